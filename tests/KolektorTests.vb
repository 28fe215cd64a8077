Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>Connecting, status, clearing, disconnecting and the tray (jobs 2, 3, 7, 8, 11-13).</summary>
Public Class KolektorTests

    ''' <summary>
    ''' Only the code matters to the stub, which replaces a stored product with the same code or
    ''' else appends it; the name just makes products distinct.
    ''' </summary>
    Private Shared Function Produkt(Kod As String) As EtDrukProduct
        Return New EtDrukProduct With {.code = Kod, .name = "Towar " & Kod}
    End Function

    ''' <summary>
    ''' The number is the only thing that tells these PZ documents apart; each carries one item of
    ''' quantity 1.
    ''' </summary>
    Private Shared Function Dokument(Numer As String) As EtDrukDocument
        Dim Dok As New EtDrukDocument With {.DocType = "PZ", .DocNumber = Numer}
        Dok.Items.Add(New EtDrukDocumentItem With {.Code = "5900000000011", .Quantity = 1})
        Return Dok
    End Function

    ''' <summary>
    ''' Gives 2 products and 3 documents, which the status labels must show as "2" and "3". Name,
    ''' serial number and app version keep what NowaPamiec sets, and the first test expects
    ''' "Kolektor testowy" and "2.4.1" from it.
    ''' </summary>
    Private Shared Function PelnaPamiec() As String
        Return NowaPamiec(Sub(p)
                              p.DataBaseDate = "2026-12-01 10:00:00"
                              p.Products.AddRange({Produkt("5900000000011"), Produkt("5900000000035")})
                              p.Documents.Documents.AddRange({Dokument("1/2026"), Dokument("2/2026"), Dokument("3/2026")})
                          End Sub)
    End Function

    <Fact>
    Public Sub PolaczenieKolektoraPokazujeJegoDaneWlaczaPrzyciskiIOkno()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Ustaw(Okno, Sub() Okno.MenuPokazUkryjOkno.PerformClick())
            Podlacz(Okno, PelnaPamiec())
            Sprawdz(Okno, Sub()
                              Assert.Equal({"Kolektor testowy", "2.4.1", "2026-12-01 10:00:00", "2", "3"},
                                           {Okno.LblNazwaKolektora.Text, Okno.LblWersjaProgramu.Text, Okno.LblDataBazyDanychKolekt.Text, Okno.LblIleTowarow.Text, Okno.LblIleDokumentow.Text})
                              ' This memory sets no serial number of its own, so only the label's
                              ' prefix is checked.
                              Assert.StartsWith("SN", Okno.LblNumerSeryjny.Text)
                              Assert.True(Okno.PanelPrzyciski.Enabled And Okno.PanelWew.Enabled And Okno.ButRozlaczKolektor.Visible)
                              Assert.Equal("Ukryj okno", Okno.MenuPokazUkryjOkno.Text)
                              Assert.True(Okno.ShowInTaskbar)
                          End Sub)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub StatusOdswiezaDaneKolektora()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = PelnaPamiec()
            Podlacz(Okno, Plik)
            ' The file is edited behind the open connection. The stub reloads the file for every
            ' command, so the next Status must report the new name and 3 + 1 = 4 documents.
            Dim Zmieniona = Kolektor.Wczytaj(Plik)
            Zmieniona.Documents.Documents.Add(Dokument("4/2026"))
            Zmieniona.FriendlyName = "Kolektor magazyn"
            Kolektor.Zapisz(Zmieniona, Plik)
            Kliknij(Okno.ButStatus)
            Sprawdz(Okno, Sub() Assert.Equal({"Kolektor magazyn", "4"}, {Okno.LblNazwaKolektora.Text, Okno.LblIleDokumentow.Text}))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub KasowanieTowarowTylkoPoPotwierdzeniu()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = PelnaPamiec()
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButKasujBaze)
            ' The confirmation must state the product count, and answering "No" must leave both
            ' products in the file.
            Assert.Contains("Liczba towarów: 2", Odpowiedz("No"))
            Assert.Equal(2, Kolektor.Wczytaj(Plik).Products.Count)
            Kliknij(Okno.ButKasujBaze)
            Odpowiedz("Yes")
            ' The collector's date label is expected to fall back to "(brak)" once the products
            ' are gone.
            Sprawdz(Okno, Sub() Assert.Equal({"0", "(brak)"}, {Okno.LblIleTowarow.Text, Okno.LblDataBazyDanychKolekt.Text}))
            Assert.Empty(Kolektor.Wczytaj(Plik).Products)
            ' Only the "Products" part was cleared, so the 3 documents stay.
            Assert.Equal(3, Kolektor.Wczytaj(Plik).Documents.Documents.Count)
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub KasowanieDokumentowPoPotwierdzeniu()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Plik = PelnaPamiec()
            Podlacz(Okno, Plik)
            Kliknij(Okno.ButKasujDokumenty)
            ' Here the confirmation is answered "Yes", and a second box reports success; the 2
            ' products must survive.
            Assert.Contains("Liczba dokumentów: 3", Odpowiedz("Yes"))
            Assert.Equal("Kasowanie zakończone powodzeniem", Odpowiedz("OK"))
            Assert.Empty(Kolektor.Wczytaj(Plik).Documents.Documents)
            Assert.Equal(2, Kolektor.Wczytaj(Plik).Products.Count)
            Sprawdz(Okno, Sub() Assert.Equal("0", Okno.LblIleDokumentow.Text))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub WyslaniePlikowEdiMowiZeProgramKolektoraGoNieObsluguje()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Podlacz(Okno, PelnaPamiec())
            Kliknij(Okno.ButWyslijEdi)
            ' Only the program's message is checked; nothing in the collector's memory is
            ' inspected.
            Assert.Contains("Program w kolektorze nie obsługuje EDI", Odpowiedz("OK"))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub RozlaczenieCzysciOknoINastepnyKolektorSieLaczy()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Pierwszy = Podlacz(Okno, PelnaPamiec())
            Kliknij(Okno.ButRozlaczKolektor)
            ' Join returns True only if the first collector's thread ended within 10 seconds. Its
            ' loop ends when a read returns 0 bytes, so this shows that disconnecting really
            ' closed the socket.
            Assert.True(Pierwszy.Join(10000))
            Sprawdz(Okno, Sub()
                              Assert.Equal("---", Okno.LblNumerSeryjny.Text)
                              Assert.Equal("---", Okno.LblIleTowarow.Text)
                              Assert.False(Okno.PanelPrzyciski.Enabled Or Okno.ButRozlaczKolektor.Visible)
                          End Sub)
            ' A second collector with a different name must be accepted after the first one left,
            ' and its name must reach the window.
            Podlacz(Okno, NowaPamiec(Sub(p) p.FriendlyName = "Drugi"))
            Sprawdz(Okno, Sub() Assert.Equal("Drugi", Okno.LblNazwaKolektora.Text))
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub TrayUkrywaPokazujeIZamykaProgramRazemZPolaczeniem()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            ' Without a window manager Xvfb minimizes nothing: the menu and the taskbar tell the state
            Ustaw(Okno, Sub() Okno.MenuPokazUkryjOkno.PerformClick())
            Ustaw(Okno, Sub() Assert.Equal({"Pokaż okno", "False"}, {Okno.MenuPokazUkryjOkno.Text, Okno.ShowInTaskbar.ToString}))
            Ustaw(Okno, Sub() Okno.MenuPokazUkryjOkno.PerformClick())
            Ustaw(Okno, Sub() Assert.Equal({"Ukryj okno", "True"}, {Okno.MenuPokazUkryjOkno.Text, Okno.ShowInTaskbar.ToString}))
            ' Closing the window only hides it: the menu and taskbar state match the hidden state,
            ' and the form is not disposed.
            Ustaw(Okno, Sub() Okno.Close())
            Ustaw(Okno, Sub() Assert.Equal({"Pokaż okno", "False"}, {Okno.MenuPokazUkryjOkno.Text, Okno.ShowInTaskbar.ToString}))
            Assert.False(Okno.IsDisposed)

            Podlacz(Okno, PelnaPamiec())
            ' The menu click opens a yes/no question, which Odpowiedz answers on the next line.
            ' "No" keeps the program running; "Yes" disposes the form and hides the tray icon.
            Wykonaj(Okno, Sub() Okno.MenuZamknijAplikacje.PerformClick())
            Odpowiedz("No")
            Assert.False(Okno.IsDisposed)
            Wykonaj(Okno, Sub() Okno.MenuZamknijAplikacje.PerformClick())
            Odpowiedz("Yes")
            Czekaj(Function() Okno.IsDisposed)
            Assert.False(Okno.IkonaTray.Visible)
            ' the listener's thread has left the connection: it no longer counts its keep-alive
            Thread.Sleep(300)
            ' The first pause lets any keep-alive step already in flight finish. Two readings
            ' taken 300 ms apart must then be equal, meaning nothing counts keep-alives any more.
            Dim Licznik = LiczTCPNoop
            Thread.Sleep(300)
            Assert.Equal(Licznik, LiczTCPNoop)
        Finally
            Zamknij()
        End Try
    End Sub

    ''' <summary>The test's own collector, for the answers the stand-in never gives.</summary>
    Private Class WlasnyKolektor
        Private ReadOnly Strumien As NetworkStream
        Private ReadOnly Odebrane As New StringBuilder
        ''' <summary>
        ''' Each instance gets its own full memory file (2 products, 3 documents), which Wykonaj
        ''' uses whenever this collector answers through the stub.
        ''' </summary>
        Public ReadOnly Plik As String = PelnaPamiec()

        Public Sub New()
            Dim Klient As TcpClient = Nothing
            ' Retries until the program's listener accepts on port 4040; a SocketException just
            ' means nobody is listening yet.
            Czekaj(Function()
                       Try
                           Klient = New TcpClient("127.0.0.1", 4040)
                           Return True
                       Catch ex As SocketException
                           Return False
                       End Try
                   End Function)
            Strumien = Klient.GetStream()
            Odpowiedz(Kolektor.Wykonaj(Czytaj(), Plik))
        End Sub

        ''' <summary>
        ''' Text left over after one object stays in Odebrane for the next call, so a second command
        ''' that came in the same read is not lost.
        ''' </summary>
        Public Function Czytaj() As EtDrukCommand
            Dim Bufor(4095) As Byte
            Dim Obiekt = Kolektor.WytnijObiekt(Odebrane)
            While Obiekt Is Nothing
                Odebrane.Append(Encoding.UTF8.GetString(Bufor, 0, Strumien.Read(Bufor, 0, Bufor.Length)))
                Obiekt = Kolektor.WytnijObiekt(Odebrane)
            End While
            Return Text.Json.JsonSerializer.Deserialize(Of EtDrukCommand)(Obiekt)
        End Function

        Public Sub Odpowiedz(Bajty As Byte())
            Strumien.Write(Bajty, 0, Bajty.Length)
        End Sub
    End Class

    <Fact>
    Public Sub BrakOdpowiedziLubBladKolektoraKonczySieKomunikatem()
        Skonfiguruj()
        Dim Okno = Uruchom()
        Try
            Dim Wlasny As New WlasnyKolektor
            Sprawdz(Okno, Sub() Assert.Equal("Kolektor testowy", Okno.LblNazwaKolektora.Text))
            ' The Status command is read but never answered, so the program must give up and show
            ' its no-answer message.
            Kliknij(Okno.ButStatus)
            Assert.Equal("Status", Wlasny.Czytaj().Command)
            Assert.Equal("Kolektor nie odpowiedział na żądanie statusu.", Uzytkownik.Odpowiedz("OK"))

            Kliknij(Okno.ButKasujDokumenty)
            ' The first command after the click is answered through the stub, so that the
            ' confirmation can appear and be answered "Yes".
            Wlasny.Odpowiedz(Kolektor.Wykonaj(Wlasny.Czytaj(), Wlasny.Plik))
            Uzytkownik.Odpowiedz("Yes")
            Assert.Equal("Clear database", Wlasny.Czytaj().Command)
            ' A hand-written answer carries an error in Data. The program must show that text as
            ' it is and must not report success.
            Wlasny.Odpowiedz(Encoding.UTF8.GetBytes("{""Response"":""Clear database"",""Data"":""Error: pamięć zablokowana""}"))
            Assert.Equal("Error: pamięć zablokowana", Uzytkownik.Odpowiedz("OK"))
            Assert.Throws(Of TimeoutException)(Function() Uzytkownik.Odpowiedz("OK", 5))   ' no "Kasowanie zakończone powodzeniem"
        Finally
            Zamknij()
        End Try
    End Sub

    <Fact>
    Public Sub OdbiorSkladaWiadomoscZKilkuOdczytowIOdcinaTekstPrzedKlamra()
        ' Port 0 lets the system pick a free port. The listener is stopped once its single
        ' connection is accepted, and the accepted stream is put where OdbierzDaneTCP reads from.
        Dim Serwer As New TcpListener(IPAddress.Loopback, 0)
        Serwer.Start()
        Using Klient As New TcpClient("127.0.0.1", CType(Serwer.LocalEndpoint, IPEndPoint).Port)
            StrumienTCP = Serwer.AcceptTcpClient().GetStream()
            Serwer.Stop()
            ' Waits until the bytes are readable on the program's side, so the next OdbierzDaneTCP
            ' call is sure to see them.
            Dim Wyslij = Sub(Tekst As String)
                             Dim Bajty = Encoding.UTF8.GetBytes(Tekst)
                             Klient.GetStream().Write(Bajty, 0, Bajty.Length)
                             Czekaj(Function() StrumienTCP.DataAvailable)
                         End Sub
            Dim Bufor(512) As Byte, Dane = "", Klamra = False, Czekano = 0
            LiczTCPNoop = 50

            ' With nothing to read, the call leaves Dane empty and Klamra False, and Czekano goes
            ' from 0 to 1.
            OdbierzDaneTCP(Bufor, Dane, Klamra, Czekano)
            Assert.Equal({"", "False", "1"}, {Dane, Klamra.ToString, Czekano.ToString})

            ' The received text keeps its leading spaces until a brace completes the object. Data
            ' arriving resets the keep-alive counter from 50 to 0, and Czekano becomes 2.
            Wyslij("   {""Response"":""St")
            OdbierzDaneTCP(Bufor, Dane, Klamra, Czekano)
            Assert.Equal({"   {""Response"":""St", "False", "2", "0"}, {Dane, Klamra.ToString, Czekano.ToString, LiczTCPNoop.ToString})

            ' The rest of the object arrives, including "ż", which takes two bytes in UTF-8. Dane
            ' becomes the object without the three leading spaces, Klamra turns True, and Czekano
            ' stays at 2.
            Wyslij("atus"",""Data"":""ż""}")
            OdbierzDaneTCP(Bufor, Dane, Klamra, Czekano)
            Assert.Equal({"{""Response"":""Status"",""Data"":""ż""}", "True", "2"}, {Dane, Klamra.ToString, Czekano.ToString})
        End Using
        ' The shared stream is cleared so that later tests don't find this closed connection.
        StrumienTCP = Nothing
    End Sub

End Class
