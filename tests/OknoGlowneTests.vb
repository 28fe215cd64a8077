Public Class OknoGlowneTests

    <Fact>
    Public Sub StartBezKonfiguracjiPytaOKonfiguracjeIBlokujePanele()
        WyczyscKonfiguracje()
        Dim Okno = Uruchom()
        Try
            Assert.Contains("nie jest skonfigurowany", Odpowiedz("No"))
            Assert.False(Odczytaj(Okno, Function() Okno.PanelGora.Enabled Or Okno.PanelWew.Enabled))
            Assert.True(Odczytaj(Okno, Function() Okno.Visible))
        Finally
            Zamknij()
        End Try
    End Sub

End Class
