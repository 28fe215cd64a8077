Public Class OknoGlowneTests

    <Fact>
    Public Sub StartBezKonfiguracjiPytaOKonfiguracjeIBlokujePanele()
        WyczyscKonfiguracje()
        Dim Okno = Uruchom(False)
        Try
            Assert.Contains("nie jest skonfigurowany", Odpowiedz("No"))
            Assert.False(Odczytaj(Okno, Function() Okno.PanelGora.Enabled Or Okno.PanelWew.Enabled))
            Assert.True(Odczytaj(Okno, Function() Okno.Visible))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub StartZKonfiguracjaWczytujeGrupyZZaznaczeniamiMagazynIUruchamiaNasluch()
        Skonfiguruj("Tow z wybranych grup", "Tak")
        ZapiszParam("Asortymenty", "Słodycze", "True")
        Dim Okno = Uruchom()
        Try
            Sprawdz(Okno, Sub()
                            Assert.Equal({"Napoje", "Słodycze"}, Okno.CheckedListaGrup.Items.Cast(Of String))
                            Assert.Equal({"Słodycze"}, Okno.CheckedListaGrup.CheckedItems.Cast(Of String))
                            Assert.Equal("Sklep", Okno.ComboMagazyn.Text)
                        End Sub)
            Czekaj(Function() SerwerTCP IsNot Nothing AndAlso SerwerTCP.LocalEndpoint.ToString = "127.0.0.1:4040")
        Finally
            Zamknij()
        End Try
    End Sub

End Class
