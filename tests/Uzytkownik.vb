Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the user: starts the program through its own entry point on a UI thread, answers its
''' message boxes and clicks its controls. The program keeps one process-wide state, so the tests
''' run one after another and each starts from a cleared configuration.
''' </summary>
Public Module Uzytkownik

    Public Const HasloBazy As String = "Stub-sa-1"

    ' Values are deleted one by one through the key names that Module1 uses: Mono keeps open keys
    ' in memory under the name they were opened with, so a deleted tree, or one opened under
    ' another spelling, would bring old values back.
    Public Sub WyczyscKonfiguracje()
        For Each Grupa In {"Konfiguracja", "Asortymenty"}
            Dim Klucz = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\PELRIMEX\\" & NazwaApl & "\\" & Grupa)
            For Each Nazwa In Klucz.GetValueNames
                Klucz.DeleteValue(Nazwa)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Saves what the configuration window saves for the database stand-in (stubs/setup.sh):
    ''' entry "sklep", user sa, warehouse "Sklep", the listener on 127.0.0.1, and the given
    ''' name/value pairs. Returns the EDI folder, a new one that does not exist yet.
    ''' </summary>
    Public Function Skonfiguruj(ParamArray Inne As String()) As String
        WyczyscKonfiguracje()
        Dim KatalogEdi = IO.Path.Combine(IO.Path.GetTempPath(), "etdruk-edi-" & Guid.NewGuid.ToString("N"))
        Dim Wartosci As New List(Of String) From {
            "Serwer", "localhost", "Baza", "pcmarket", "Driver", "SQL Server", "PolaczeniePCM", "sklep",
            "Auth", "UserPass", "User", "sa", "Pass", New Szyfrowanie().Encrypt(HasloBazy), "Magazyn", "Sklep",
            "Katalog EDI", KatalogEdi, "Adres IP", "127.0.0.1", "Port TCP", "4040"}
        Wartosci.AddRange(Inne)
        For I = 0 To Wartosci.Count - 1 Step 2
            ZapiszParam("Konfiguracja", Wartosci(I), Wartosci(I + 1))
        Next
        Return KatalogEdi
    End Function

    ''' <summary>
    ''' Starts the program as its start command does and returns its main window: once shown, or
    ''' (Pokazane False) as soon as it loads, since an unconfigured start asks before it shows.
    ''' </summary>
    Public Function Uruchom(Optional Pokazane As Boolean = True) As FormWeWy
        ZamknijAplikacje = False
        OknoGlowne = Nothing
        DaneKolektora = Nothing
        SerwerTCP = Nothing
        JsonOptions = New Text.Json.JsonSerializerOptions
        Dim Watek As New Thread(Sub() GetType(FormWeWy).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        Watek.SetApartmentState(ApartmentState.STA)
        Watek.Start()
        Czekaj(Function() OknoGlowne IsNot Nothing AndAlso OknoGlowne.IsHandleCreated AndAlso (Zaladowany(OknoGlowne) Or Not Pokazane))
        Return OknoGlowne
    End Function

    ''' <summary>Ends the program from the tray menu, then waits until its listener has stopped.</summary>
    Public Sub Zamknij()
        If OknoGlowne Is Nothing OrElse Not OknoGlowne.IsHandleCreated Then Exit Sub
        Dim Okno = OknoGlowne
        For Each Inne In Application.OpenForms.OfType(Of Form).Where(Function(f) f IsNot Okno).ToList
            Ustaw(Inne, Sub() Inne.Close())
        Next
        Wykonaj(Okno, Sub() Okno.MenuZamknijAplikacje.PerformClick())
        Odpowiedz("Yes")
        Czekaj(Function() Okno.IsDisposed OrElse Not Okno.Visible)
        Thread.Sleep(1500)
    End Sub

    ''' <summary>
    ''' Mono shows a form before its Load has run, so a user's first click could come before it;
    ''' the form tells it has loaded in a field of its own.
    ''' </summary>
    Private Function Zaladowany(Okno As Form) As Boolean
        Return Okno.Visible AndAlso CBool(GetType(Form).GetField("is_loaded", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Okno))
    End Function

    ''' <summary>Waits while Mono recreates the window's handle (ShowInTaskbar does that).</summary>
    Private Function Uchwyt(Okno As Control) As Control
        Czekaj(Function() Okno.IsHandleCreated)
        Return Okno
    End Function

    ''' <summary>Runs an action on the window's thread without waiting for it, as a click does.</summary>
    Public Sub Wykonaj(Okno As Control, Akcja As Action)
        Uchwyt(Okno).BeginInvoke(Akcja)
    End Sub

    ''' <summary>Changes something on the window's thread and waits until it is done.</summary>
    Public Sub Ustaw(Okno As Control, Akcja As Action)
        Uchwyt(Okno).Invoke(Akcja)
    End Sub

    ''' <summary>
    ''' Checks the window on its thread until the checks pass, as a user looks until the window
    ''' shows the result; after the time is up the last failure stands.
    ''' </summary>
    Public Sub Sprawdz(Okno As Control, Sprawdzenie As Action, Optional Sekundy As Integer = 20)
        Dim Koniec = Date.Now.AddSeconds(Sekundy)
        Do
            Try
                Okno.Invoke(Sprawdzenie)
                Exit Sub
            Catch ex As Exception When Date.Now < Koniec
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    ''' <summary>Reads something on the window's thread.</summary>
    Public Function Odczytaj(Of T)(Okno As Control, Odczyt As Func(Of T)) As T
        Return CType(Uchwyt(Okno).Invoke(Odczyt), T)
    End Function

    Public Sub Kliknij(Przycisk As Button)
        Wykonaj(Przycisk, Sub() Przycisk.PerformClick())
    End Sub

    Public Sub Czekaj(Warunek As Func(Of Boolean), Optional Sekundy As Integer = 20)
        Dim Koniec = Date.Now.AddSeconds(Sekundy)
        While Not Warunek()
            If Date.Now > Koniec Then Throw New TimeoutException("Nie doczekano się stanu okna: " & String.Join(", ", Application.OpenForms.OfType(Of Form).Select(Function(f) f.GetType.Name & "/" & f.Visible & "/" & f.Text)))
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Waits for an open window of the given type (and condition) and returns it.</summary>
    Public Function Formularz(Of T As Form)(Optional Warunek As Func(Of T, Boolean) = Nothing, Optional Sekundy As Integer = 20) As T
        Dim Wynik As T = Nothing
        Czekaj(Function()
                   Try
                       Wynik = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) Zaladowany(f) AndAlso (Warunek Is Nothing OrElse Warunek(f)))
                   Catch ex As InvalidOperationException
                   End Try
                   Return Wynik IsNot Nothing
               End Function, Sekundy)
        Return Wynik
    End Function

    ''' <summary>Waits for the open message box, presses the named button and returns the box's text.</summary>
    Public Function Odpowiedz(Przycisk As String, Optional Sekundy As Integer = 20) As String
        Dim Okno = Formularz(Of Form)(Function(f) f.GetType.Name = "MessageBoxForm", Sekundy)
        Dim Tekst = CStr(Okno.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Okno))
        Kliknij(Okno.Controls.OfType(Of Button).First(Function(b) b.Text = Przycisk))
        Czekaj(Function() Okno.IsDisposed OrElse Not Okno.Visible)
        Return Tekst
    End Function

    ''' <summary>Picks a folder in the open folder dialog, as a user does in its tree, and presses OK.</summary>
    Public Sub WskazFolder(Sciezka As String)
        Dim Okno = Formularz(Of Form)(Function(f) f.Controls.OfType(Of TreeView).Any())
        Dim Drzewo = Okno.Controls.OfType(Of TreeView).First()
        Ustaw(Okno, Sub() Drzewo.GetType.GetProperty("SelectedPath").SetValue(Drzewo, Sciezka))
        Kliknij(Okno.Controls.OfType(Of Button).First(Function(b) b.Text = "OK"))
        Czekaj(Function() Okno.IsDisposed OrElse Not Okno.Visible)
    End Sub

    ''' <summary>Opens the configuration window from the tray menu.</summary>
    Public Function OtworzKonfiguracje(Okno As FormWeWy) As FormKonfig
        Wykonaj(Okno, Sub() Okno.MenuKonfiguracja.PerformClick())
        Return Formularz(Of FormKonfig)()
    End Function

    ''' <summary>A memory for the collector stand-in (stubs/Kolektor), saved to a new file.</summary>
    Public Function NowaPamiec(Optional Zmiana As Action(Of PamiecKolektora) = Nothing) As String
        Dim Pamiec As New PamiecKolektora With {.FriendlyName = "Kolektor testowy", .SerialNumber = "SN" & Guid.NewGuid.ToString("N").Substring(0, 8), .AppVersion = "2.4.1"}
        If Zmiana IsNot Nothing Then Zmiana(Pamiec)
        Dim Plik = IO.Path.Combine(IO.Path.GetTempPath(), "kolektor-" & Guid.NewGuid.ToString("N") & ".json")
        Kolektor.Zapisz(Pamiec, Plik)
        Return Plik
    End Function

    ''' <summary>
    ''' Connects the collector stand-in with the given memory, as a device does, and returns its
    ''' thread once the main window shows the collector. The thread ends with the connection.
    ''' </summary>
    Public Function Podlacz(Okno As FormWeWy, Plik As String, Optional CzekajNaOkno As Boolean = True) As Thread
        Dim Watek As New Thread(Sub()
                                    Do
                                        Try
                                            Kolektor.Obsluz(Plik, "127.0.0.1", 4040, IO.TextWriter.Null)
                                            Exit Do
                                        Catch ex As Net.Sockets.SocketException When ex.SocketErrorCode = Net.Sockets.SocketError.ConnectionRefused
                                            Thread.Sleep(100)
                                        Catch ex As Exception
                                            Exit Do
                                        End Try
                                    Loop
                                End Sub) With {.IsBackground = True}
        Watek.Start()
        If CzekajNaOkno Then Sprawdz(Okno, Sub() Assert.NotEqual("---", Okno.LblNumerSeryjny.Text))
        Return Watek
    End Function

    ''' <summary>Changes the database stand-in through the ODBC driver that the program uses.</summary>
    Public Sub Baza(Sql As String, ParamArray Wartosci As Object())
        Using Polaczenie As New Data.Odbc.OdbcConnection("Driver={SQL Server};Server=localhost;Database=pcmarket;Uid=sa;Pwd=" & HasloBazy & ";")
            Polaczenie.Open()
            Using Polecenie As New Data.Odbc.OdbcCommand(Sql, Polaczenie)
                For Each Wartosc In Wartosci
                    Polecenie.Parameters.AddWithValue("?", Wartosc)
                Next
                Polecenie.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
