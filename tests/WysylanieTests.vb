''' <summary>Sending products to the collector: all, only active, changes (jobs 4-6).</summary>
Public Class WysylanieTests

    ''' <summary>
    ''' The codes are sorted so that comparisons with `Wszystkie` do not depend on their order in
    ''' the memory file.
    ''' </summary>
    Private Shared Function Kody(Plik As String) As String()
        Return Kolektor.Wczytaj(Plik).Products.Select(Function(p) p.code).OrderBy(Function(k) k).ToArray
    End Function

    Private Shared Function Towar(Plik As String, Kod As String) As EtDrukProduct
        Return Kolektor.Wczytaj(Plik).Products.Single(Function(p) p.code = Kod)
    End Function

    ''' <summary>Clicks a send button and returns the closing message, answering the question about clearing first.</summary>
    Private Shared Function Wyslij(Przycisk As Button, Optional Wyczysc As String = Nothing) As String
        ' The click is not awaited, so the message boxes that follow are answered while the send
        ' runs.
        Kliknij(Przycisk)
        ' Tests pass `Wyczysc` only where the memory already holds products. Otherwise the next
        ' box has to be the closing one, which has an OK button.
        If Wyczysc IsNot Nothing Then Assert.Contains("usunąć z kolektora dotychczasowe towary", Odpowiedz(Wyczysc))
        ' The closing message gets 60 seconds instead of the default 20, so a longer send still
        ' finishes in time.
        Return Odpowiedz("OK", 60)
    End Function

    ''' <summary>
    ''' This matches the closing message exactly, including the line break. For example, Wynik(6, 0)
    ''' gives "Liczba towarów dodanych: 6", a new line, then "Liczba towarów zaktualizowanych: 0".
    ''' </summary>
    Private Shared Function Wynik(Dodane As Integer, Zmienione As Integer) As String
        Return "Liczba towarów dodanych: " & Dodane & vbNewLine & "Liczba towarów zaktualizowanych: " & Zmienione
    End Function

    ''' <summary>
    ''' The copy is named after the serial number, and each `NowaPamiec` draws a new one, so tests
    ''' never share a copy.
    ''' </summary>
    Private Shared Function KopiaLokalna(Plik As String) As String
        Return IO.Path.GetDirectoryName(Application.LocalUserAppDataPath) & "/Baza " & Kolektor.Wczytaj(Plik).SerialNumber & ".txt"
    End Function

    ''' <summary>
    ''' These are all products under the default configuration, sorted the way `Kody` sorts.
    ''' </summary>
    Private Shared ReadOnly Wszystkie As String() = {"5900000000011", "5900000000028", "5900000000035", "5900000000042", "5900000000066", "5900000000073"}

    <Fact>
    Public Sub WyslijWszystkoCzysciKolektorNaZyczenieIWysylaKazdyTowarZDanymi()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            ' The extra product is not in the database. Answering Yes to clearing removes it,
            ' which is why the memory ends with exactly `Wszystkie`.
            Dim Plik = NowaPamiec(Sub(p) p.Products.Add(New EtDrukProduct With {.code = "1111111111111", .name = "Stary"}))
            Podlacz(Okno, Plik)
            Dim Przed = Date.Now.AddSeconds(-2)
            Dim Tekst = Wyslij(Okno.ButWyslijWszystko, "Yes")
            Assert.Contains("data bazy danych w kolektorze zaktualizowana", Tekst)
            Assert.Contains(Wynik(6, 0), Tekst)
            Assert.Equal(Wszystkie, Kody(Plik))
            Dim Sok = Towar(Plik, "5900000000035")
            Assert.Equal({"Sok pomarańczowy 1l", "4.20", "2.50", "20.000", "5%", "szt.", "zgrz.", "12.000", "Tłocznia Soków Sp. z o.o.", "102", "2", "2026-11-03 09:00:00"},
                         {Sok.name, Sok.selling_price?.ToString(Globalization.CultureInfo.InvariantCulture), Sok.purchase_price?.ToString(Globalization.CultureInfo.InvariantCulture),
                          Sok.stock?.ToString(Globalization.CultureInfo.InvariantCulture), Sok.vat_rate, Sok.unit, Sok.conversion_unit,
                          Sok.conversion_factor?.ToString(Globalization.CultureInfo.InvariantCulture), Sok.manufacturer, Sok.cku, Sok.id, Sok.last_store_update})
            Assert.Equal(7.38D, CDec(Towar(Plik, "5900000000028").selling_price))
            Assert.Equal("zw.", Towar(Plik, "5900000000073").vat_rate)
            Dim DataBazy = Date.ParseExact(Kolektor.Wczytaj(Plik).DataBaseDate, "yyyy-MM-dd HH:mm:ss", Nothing)
            Assert.InRange(DataBazy, Przed, Date.Now.AddSeconds(2))
            Sprawdz(Okno, Sub() Assert.Equal("6", Okno.LblIleTowarow.Text))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub WyslijAktywneWysylaTylkoTowaryDlaUrzadzen()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = NowaPamiec()
            Podlacz(Okno, Plik)
            ' Only active products are sent, so 5900000000066 is missing and 5 are added instead
            ' of 6.
            Assert.Contains(Wynik(5, 0), Wyslij(Okno.ButWyslijAktywne))
            Assert.Equal(Wszystkie.Where(Function(k) k <> "5900000000066"), Kody(Plik))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub WyslijZmianyWysylaTylkoZmienionyTowar()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = NowaPamiec()
            Podlacz(Okno, Plik)
            ' The first send of changes fills the empty memory with all 6 products. The price
            ' change on product 3, which is 5900000000042, is then the only update.
            Assert.Contains(Wynik(6, 0), Wyslij(Okno.ButWyslijZmiany))
            Baza("UPDATE Towar SET CenaDet = CenaDet + ? WHERE TowId = ?", 1, 3)
            Try
                Assert.Contains(Wynik(0, 1), Wyslij(Okno.ButWyslijZmiany))
            Finally
                Baza("UPDATE Towar SET CenaDet = CenaDet - ? WHERE TowId = ?", 1, 3)
            End Try
            ' The collector keeps the raised price it received, even though the database has been
            ' restored.
            Assert.Equal(6.48D, CDec(Towar(Plik, "5900000000042").selling_price))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub MetodaSynchronizacjiDecydujeKtoreZmianySaWysylane()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = NowaPamiec()
            Podlacz(Okno, Plik)
            Wyslij(Okno.ButWyslijWszystko)
            Baza("UPDATE Istw SET StanMag = StanMag + ? WHERE TowId = ?", 5, 3)
            Baza("UPDATE Towar SET CenaEw = CenaEw + ? WHERE TowId = ?", 1, 8)
            Try
                ' Under the default method, neither the stock change of 5900000000042 nor the
                ' purchase price change of 5900000000073 counts, so nothing is sent.
                Assert.Contains(Wynik(0, 0), Wyslij(Okno.ButWyslijZmiany))
                Ustaw(Okno, Sub() Okno.RadioSyncZmianyPozaStanem.Checked = True)
                ' This method counts the purchase price change, giving 0 added and 1 updated, but
                ' still skips stock.
                Assert.Contains(Wynik(0, 1), Wyslij(Okno.ButWyslijZmiany))
                Assert.Equal(4D, CDec(Towar(Plik, "5900000000073").purchase_price))
                Ustaw(Okno, Sub() Okno.RadioSyncWszystZmiany.Checked = True)
                ' Counting all changes now also picks up the stock change, which shows as 35. The
                ' purchase price change was already sent, so only one product is updated.
                Assert.Contains(Wynik(0, 1), Wyslij(Okno.ButWyslijZmiany))
                Assert.Equal(35D, CDec(Towar(Plik, "5900000000042").stock))
            Finally
                Baza("UPDATE Istw SET StanMag = StanMag - ? WHERE TowId = ?", 5, 3)
                Baza("UPDATE Towar SET CenaEw = CenaEw - ? WHERE TowId = ?", 1, 8)
            End Try
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub ZmianyPorownujeZKopiaLokalnaGdyDataSieZgadzaAInaczejZBazaKolektora()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = NowaPamiec()
            Podlacz(Okno, Plik)
            Wyslij(Okno.ButWyslijWszystko)
            Assert.True(IO.File.Exists(KopiaLokalna(Plik)))
            Dim Usun = Sub(Kod As String, NowaData As String)
                           Dim P = Kolektor.Wczytaj(Plik)
                           P.Products.RemoveAll(Function(t) t.code = Kod)
                           If NowaData IsNot Nothing Then P.DataBaseDate = NowaData
                           Kolektor.Zapisz(P, Plik)
                           Kliknij(Okno.ButStatus)
                           ' The status click makes the program read the memory again, and the
                           ' test waits until the label shows its date.
                           Sprawdz(Okno, Sub() Assert.Equal(P.DataBaseDate, Okno.LblDataBazyDanychKolekt.Text))
                       End Sub

            ' The date still matches the local copy, so changes are measured against that copy.
            ' The copy still holds 5900000000042, so its removal goes unnoticed.
            Usun("5900000000042", Nothing)
            Assert.Contains(Wynik(0, 0), Wyslij(Okno.ButWyslijZmiany))
            IO.File.Delete(KopiaLokalna(Plik))
            ' Without the local copy, changes are measured against the collector's own products,
            ' so 5900000000042 is added again.
            Assert.Contains(Wynik(1, 0), Wyslij(Okno.ButWyslijZmiany))
            Usun("5900000000073", "2020-01-01 00:00:00")
            ' A date that differs from the local copy also makes the program compare with the
            ' collector, so 5900000000073 comes back.
            Assert.Contains(Wynik(1, 0), Wyslij(Okno.ButWyslijZmiany))
            Assert.Equal(Wszystkie, Kody(Plik))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub OpcjeWybierajaTowaryCeneNazweIStan()
        ' This configuration includes deleted products, takes names from "Opis 1" and prices from
        ' "Cena hurtowa", and reads stock from "Magazyn główny".
        Skonfiguruj("Wyślij także usunięte", "Tak", "Użyj niestandardowej nazwy towaru", "Tak", "Pole niestandardowej nazwy towaru", "Opis 1",
                    "Cena sprzedaży", "Cena hurtowa", "Magazyn", "Magazyn główny")
        Dim Okno = Uruchom()
        Try
            Dim Plik = NowaPamiec()
            Podlacz(Okno, Plik)
            ' This sends only the second group, with weighed codes and without additional codes.
            Ustaw(Okno, Sub()
                            Okno.CheckKodyDod.Checked = False
                            Okno.CheckKodyWazone.Checked = True
                            Okno.RadioTowZGrup.Checked = True
                            Okno.CheckedListaGrup.SetItemChecked(1, True)
                        End Sub)
            Wyslij(Okno.ButWyslijWszystko)
            Assert.Equal({"200000100000?", "5900000000042", "5900000000059", "5900000000066"}, Kody(Plik))

            Ustaw(Okno, Sub()
                            Okno.CheckKodyDod.Checked = True
                            Okno.CheckKodyWazone.Checked = False
                            Okno.CheckKodyKrotkie.Checked = True
                            Okno.RadioTowWszyst.Checked = True
                        End Sub)
            Wyslij(Okno.ButWyslijWszystko, "Yes")
            ' Additional and short codes bring in "1234". 5900000000059, which is absent under the
            ' default configuration, appears under these options in both sends.
            Assert.Equal({"1234", "5900000000011", "5900000000028", "5900000000035", "5900000000042", "5900000000059", "5900000000066", "5900000000073"}, Kody(Plik))
            Dim Woda = Towar(Plik, "5900000000011")
            Assert.Equal({"Woda niegazowana", "1.11", "101.000"}, {Woda.name, Woda.selling_price?.ToString(Globalization.CultureInfo.InvariantCulture), Woda.stock?.ToString(Globalization.CultureInfo.InvariantCulture)})
            ' Taken from the wholesale price field, this product's price is 6.64, against 7.38
            ' under the default configuration.
            Assert.Equal(6.64D, CDec(Towar(Plik, "5900000000028").selling_price))
            Assert.Equal("Sok pomarańczowy 1l", Towar(Plik, "5900000000035").name)

            Ustaw(Okno, Sub() Okno.ComboMagazyn.SelectedItem = "Hurtownia")
            Kliknij(Okno.ButWyslijWszystko)
            Odpowiedz("No")
            ' The memory holds products, so the clearing question comes first. For the "Hurtownia"
            ' warehouse the program then finds nothing to send.
            Assert.Equal("Brak danych do wysłania", Odpowiedz("OK"))
        Finally
            Zamknij()
        End Try
    End Sub

End Class
