''' <summary>The configuration window (jobs 15-18) against the database stand-in of stubs/.</summary>
Public Class KonfiguracjaTests

    ''' <summary>
    ''' Runs the connection test and returns the text of the message box that reports its result.
    ''' </summary>
    Private Shared Function Test(Konfig As FormKonfig) As String
        Kliknij(Konfig.ButTest)
        Return Odpowiedz("OK")
    End Function

    <Fact>
    Public Sub OtwarciePokazujeZapisaneOpcjeZBazaGrupamiIMagazynami()
        ' The option pairs make the group filter active and turn off additional codes. Marking
        ' "Słodycze" in Asortymenty must then show up as the only checked group.
        Dim KatalogEdi = Skonfiguruj("Tow z wybranych grup", "Tak", "Kody dodatkowe", "Nie")
        ZapiszParam("Asortymenty", "Słodycze", "True")
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            Sprawdz(Konfig, Sub()
                              Assert.Equal({"sklep"}, Konfig.ComboPolaczeniePCM.Items.Cast(Of String))
                              Assert.Equal("sklep", Konfig.ComboPolaczeniePCM.Text)
                              ' "<<Wybierz>>" sits at index 0 before the real warehouses, and the
                              ' saved warehouse "Sklep" is selected.
                              Assert.Equal({"<<Wybierz>>", "Sklep", "Magazyn główny", "Hurtownia"}, Konfig.ComboMagazyn.Items.Cast(Of String))
                              Assert.Equal("Sklep", Konfig.ComboMagazyn.Text)
                              Assert.Equal({"Napoje", "Słodycze"}, Konfig.CheckedListaGrup.Items.Cast(Of String))
                              Assert.Equal({"Słodycze"}, Konfig.CheckedListaGrup.CheckedItems.Cast(Of String))
                              Assert.True(Konfig.RadioUserPass.Checked And Konfig.RadioTowZGrup.Checked)
                              Assert.False(Konfig.CheckKodyDod.Checked)
                              ' The stored password is encrypted (see the save test), yet the box
                              ' must show it in plain text.
                              Assert.Equal(HasloBazy, Konfig.TextPass.Text)
                              Assert.Equal(KatalogEdi, Konfig.TextKatalogZPlikamiEDI.Text)
                              Assert.Equal("127.0.0.1", Konfig.ComboAdresIP.Text)
                          End Sub)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub TestPolaczeniaLiczyTowaryWgOpcji()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            ' With the default options the test counts 6 products; the next test measures every
            ' option against this baseline.
            Assert.Contains("Ilość towarów: 6", Test(Konfig))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub KazdaOpcjaZmieniaLiczbeTowarowJakMowiJejWarunek()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            Dim Opcje As New Dictionary(Of CheckBox, String) From {
                {Konfig.CheckKodyDod, "5"}, {Konfig.CheckKodyKrotkie, "7"}, {Konfig.CheckKodyWazone, "7"}, {Konfig.CheckUsuniete, "7"}}
            ' Each option is flipped, counted and flipped back, so every expected count is the
            ' baseline of 6 changed by that one option: 5 with additional codes, 7 for each of the
            ' others.
            For Each Opcja In Opcje
                Ustaw(Konfig, Sub() Opcja.Key.Checked = Not Opcja.Key.Checked)
                Assert.Contains("Ilość towarów: " & Opcja.Value, Test(Konfig))
                Ustaw(Konfig, Sub() Opcja.Key.Checked = Not Opcja.Key.Checked)
            Next
            Ustaw(Konfig, Sub() Konfig.RadioTylkoAktywne.Checked = True)
            Assert.Contains("Ilość towarów: 5", Test(Konfig))
            Ustaw(Konfig, Sub()
                              ' The whole-base choice undoes "only active" before the group filter
                              ' is turned on. With only group 1 ("Słodycze") checked there are 2
                              ' products, and with both groups there are 6 again.
                              Konfig.RadioCalaBaza.Checked = True
                              Konfig.RadioTowZGrup.Checked = True
                              Konfig.CheckedListaGrup.SetItemChecked(1, True)
                          End Sub)
            Assert.Contains("Ilość towarów: 2", Test(Konfig))
            Ustaw(Konfig, Sub() Konfig.CheckedListaGrup.SetItemChecked(0, True))
            Assert.Contains("Ilość towarów: 6", Test(Konfig))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub TestBezMagazynuLubZeZlymHaslemMowiCoJestNieTak()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            ' Index 0 is "<<Wybierz>>". The test must refuse with "Wybierz Magazyn", and the box
            ' after it is dismissed without checking its text.
            Ustaw(Konfig, Sub() Konfig.ComboMagazyn.SelectedIndex = 0)
            Kliknij(Konfig.ButTest)
            Assert.Equal("Wybierz Magazyn", Odpowiedz("OK"))
            Odpowiedz("OK")
            Ustaw(Konfig, Sub() Konfig.TextPass.Text = "zle haslo")
            Dim Tekst = Test(Konfig)
            Assert.Contains("Wystąpił błąd podczas połączenia z bazą danych", Tekst)
            Assert.Contains("password authentication failed for user ""sa""", Tekst)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub ZapiszOdmawiaBezMagazynuIKataloguPotemZapisujeIOknoGlowneCzytaJeNaNowo()
        WyczyscKonfiguracje()
        Dim KatalogEdi = IO.Path.GetTempPath()
        ' With no configuration at all, the program starts by asking a question. "Yes" leads to
        ' the configuration form, fetched next by Formularz.
        Dim Okno = Uruchom(False)
        Try
            Odpowiedz("Yes")
            Dim Konfig = Formularz(Of FormKonfig)()
            Ustaw(Konfig, Sub() Konfig.ComboPolaczeniePCM.SelectedItem = "sklep")
            ' Choosing the connection loads that database's two groups.
            Assert.Equal(2, Odczytaj(Konfig, Function() Konfig.CheckedListaGrup.Items.Count))
            Kliknij(Konfig.ButZapisz)
            Assert.Equal("Wybierz Magazyn", Odpowiedz("OK"))
            Ustaw(Konfig, Sub() Konfig.ComboMagazyn.SelectedItem = "Sklep")
            Kliknij(Konfig.ButZapisz)
            Assert.Contains("folder dla plików EDI", Odpowiedz("OK"))
            ' Both refusals, for the warehouse and then for the EDI folder, must leave nothing
            ' saved.
            Assert.Null(OdczytParam("Konfiguracja", "Magazyn", Nothing))

            Ustaw(Konfig, Sub()
                              Konfig.TextKatalogZPlikamiEDI.Text = KatalogEdi
                              Konfig.RadioUserPass.Checked = True
                              Konfig.TextPass.Text = HasloBazy
                              Konfig.RadioTowZGrup.Checked = True
                              Konfig.CheckedListaGrup.SetItemChecked(0, True)
                          End Sub)
            Kliknij(Konfig.ButZapisz)
            Czekaj(Function() Konfig.IsDisposed)

            ' Saving stores the warehouse and a driver of "SQL Server". The password is kept
            ' encrypted and decrypts back to the one typed. Each group is stored under its own
            ' name as "True" or "False".
            Assert.Equal("Sklep", OdczytParam("Konfiguracja", "Magazyn", ""))
            Assert.Equal("SQL Server", OdczytParam("Konfiguracja", "Driver", ""))
            Assert.NotEqual(HasloBazy, OdczytParam("Konfiguracja", "Pass", ""))
            Assert.Equal(HasloBazy, New Szyfrowanie().Decrypt(OdczytParam("Konfiguracja", "Pass", "")))
            Assert.Equal("True", OdczytParam("Asortymenty", "Napoje", ""))
            Assert.Equal("False", OdczytParam("Asortymenty", "Słodycze", ""))
            Sprawdz(Okno, Sub()
                            Assert.Equal("Sklep", Okno.ComboMagazyn.Text)
                            Assert.Equal({"Napoje"}, Okno.CheckedListaGrup.CheckedItems.Cast(Of String))
                            Assert.True(Okno.RadioTowZGrup.Checked And Okno.PanelGora.Enabled)
                        End Sub)
            ' Once a configuration is saved, the main window is expected to start its TCP
            ' listener.
            Czekaj(Function() SerwerTCP IsNot Nothing)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub ZapisPrzyDzialajacymNasluchuNieGubiKolektoraAWysylanieBierzeNoweOpcje()
        ' Starting with "send deleted too" on would make the count 7. Turning it off and saving
        ' must give the baseline of 6, which shows that sending reads the options just saved.
        Skonfiguruj("Wyślij także usunięte", "Tak")
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            Ustaw(Konfig, Sub() Konfig.CheckUsuniete.Checked = False)
            Kliknij(Konfig.ButZapisz)
            Czekaj(Function() Konfig.IsDisposed)
            ' a collector comes some time later; the listener that Save stopped has retried by then
            Threading.Thread.Sleep(2000)
            Podlacz(Okno, NowaPamiec())
            Threading.Thread.Sleep(2500)
            Assert.Equal("Kolektor testowy", Odczytaj(Okno, Function() Okno.LblNazwaKolektora.Text))
            Kliknij(Okno.ButWyslijWszystko)
            ' Sending every product takes longer, so the box gets 60 instead of the usual wait.
            Assert.Contains("Liczba towarów dodanych: 6" & vbNewLine, Odpowiedz("OK", 60))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub WskazanieFolderuPrzelacznikiIAnuluj()
        ' With trusted authentication the password box is disabled, and the group list is disabled
        ' because the group filter is off.
        Dim KatalogEdi = Skonfiguruj("Auth", "Trust")
        Dim Inny = IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "etdruk-edi-test")).FullName
        Dim Okno = Uruchom()
        Try
            Dim Konfig = OtworzKonfiguracje(Okno)
            Kliknij(Konfig.ButWskazKatPlikowEDI)
            WskazFolder(Inny)
            Ustaw(Konfig, Sub()
                              Assert.Equal(Inny, Konfig.TextKatalogZPlikamiEDI.Text)
                              Assert.False(Konfig.TextPass.Enabled Or Konfig.CheckedListaGrup.Enabled)
                              Konfig.RadioUserPass.Checked = True
                              Konfig.RadioTowZGrup.Checked = True
                              Assert.True(Konfig.TextPass.Enabled And Konfig.TextUser.Enabled And Konfig.CheckedListaGrup.Enabled)
                          End Sub)
            ' Cancel must discard both the newly chosen folder and the switch to user and
            ' password.
            Kliknij(Konfig.ButAnuluj)
            Czekaj(Function() Konfig.IsDisposed)
            Assert.Equal(KatalogEdi, OdczytParam("Konfiguracja", "Katalog EDI", ""))
            Assert.Equal("Trust", OdczytParam("Konfiguracja", "Auth", ""))
        Finally
            Zamknij()
        End Try
    End Sub

End Class
