''' <summary>
''' Drives the program's start-up and main window as a user would. Each test writes or clears the
''' registry configuration, starts the program through `Uruchom` and calls `Zamknij` in `Finally`.
''' The tests run one after another, so `Zamknij` leaves no window or listener for the next one. The
''' unconfigured start must be answered before the window shows. A configured start fills the group
''' list and warehouse and starts the TCP listener on the address and port that `Skonfiguruj` saves.
''' </summary>
Public Class OknoGlowneTests

    <Fact>
    Public Sub StartBezKonfiguracjiPytaOKonfiguracjeIBlokujePanele()
        WyczyscKonfiguracje()
        ' `False` makes `Uruchom` return once the window has loaded, because the configuration
        ' question comes before the window is shown.
        Dim Okno = Uruchom(False)
        Try
            Assert.Contains("nie jest skonfigurowany", Odpowiedz("No"))
            ' This reads both panels on the window's thread and is False only when both are
            ' disabled.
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
            ' The listener starts apart from the window, so the test polls for it instead of
            ' checking once.
            Czekaj(Function() SerwerTCP IsNot Nothing AndAlso SerwerTCP.LocalEndpoint.ToString = "127.0.0.1:4040")
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub StartZminimalizowanyChowaOknoIUruchamiaNasluch()
        Skonfiguruj("Uruchom zminimalizowane", "Tak")
        Dim Okno = Uruchom()
        Try
            Sprawdz(Okno, Sub() Assert.Equal({"Pokaż okno", "False"}, {Okno.MenuPokazUkryjOkno.Text, Okno.ShowInTaskbar.ToString}))
            Czekaj(Function() SerwerTCP IsNot Nothing)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub PanelPrzyciskowWysuwaSieIWraca()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Podlacz(Okno, NowaPamiec())
            Dim Lewy = Odczytaj(Okno, Function() Okno.PanelWysuwany.Left)
            Ustaw(Okno, Sub() Okno.ButWysun.PerformClick())
            Ustaw(Okno, Sub()
                            Assert.Equal(">", Okno.ButWysun.Text)
                            ' The panel moves left by its width minus the button's right edge, so
                            ' its right edge ends at the old left edge plus that button edge. For
                            ' example, with Lewy 0, width 200 and button right edge 30, Left
                            ' becomes -170.
                            Assert.Equal(Lewy - (Okno.PanelWysuwany.Width - Okno.ButWysun.Right), Okno.PanelWysuwany.Left)
                        End Sub)
            Ustaw(Okno, Sub() Okno.ButWysun.PerformClick())
            Ustaw(Okno, Sub() Assert.Equal({"<", Lewy.ToString}, {Okno.ButWysun.Text, Okno.PanelWysuwany.Left.ToString}))
        Finally
            Zamknij()
        End Try
    End Sub

End Class
