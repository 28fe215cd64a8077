Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the user: starts the program through its own entry point on a UI thread, answers its
''' message boxes and clicks its controls. The program keeps one process-wide state, so the tests
''' run one after another and each starts from a cleared configuration.
''' </summary>
Public Module Uzytkownik

    Public Sub WyczyscKonfiguracje()
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\PELRIMEX\" & NazwaApl, False)
    End Sub

    ''' <summary>Starts the program as its start command does and returns its main window.</summary>
    Public Function Uruchom() As FormWeWy
        ZamknijAplikacje = False
        OknoGlowne = Nothing
        DaneKolektora = Nothing
        SerwerTCP = Nothing
        Dim Watek As New Thread(Sub() GetType(FormWeWy).Assembly.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        Watek.SetApartmentState(ApartmentState.STA)
        Watek.Start()
        Czekaj(Function() OknoGlowne IsNot Nothing AndAlso OknoGlowne.IsHandleCreated)
        Return OknoGlowne
    End Function

    ''' <summary>Ends the program from the tray menu, then waits until its listener has stopped.</summary>
    Public Sub Zamknij()
        If OknoGlowne Is Nothing OrElse Not OknoGlowne.IsHandleCreated Then Exit Sub
        Dim Okno = OknoGlowne
        Wykonaj(Okno, Sub() Okno.MenuZamknijAplikacje.PerformClick())
        Odpowiedz("Yes")
        Czekaj(Function() Okno.IsDisposed OrElse Not Okno.Visible)
        Thread.Sleep(1500)
    End Sub

    ''' <summary>Runs an action on the window's thread without waiting for it, as a click does.</summary>
    Public Sub Wykonaj(Okno As Control, Akcja As Action)
        Okno.BeginInvoke(Akcja)
    End Sub

    ''' <summary>Reads something on the window's thread.</summary>
    Public Function Odczytaj(Of T)(Okno As Control, Odczyt As Func(Of T)) As T
        Return CType(Okno.Invoke(Odczyt), T)
    End Function

    Public Sub Kliknij(Przycisk As Button)
        Wykonaj(Przycisk, Sub() Przycisk.PerformClick())
    End Sub

    Public Sub Czekaj(Warunek As Func(Of Boolean), Optional Sekundy As Integer = 20)
        Dim Koniec = Date.Now.AddSeconds(Sekundy)
        While Not Warunek()
            If Date.Now > Koniec Then Throw New TimeoutException("Nie doczekano się stanu okna")
            Thread.Sleep(50)
        End While
    End Sub

    Private Function OtwartyKomunikat() As Form
        Try
            For Each Okno As Form In Application.OpenForms
                If Okno.GetType.Name = "MessageBoxForm" AndAlso Okno.Visible Then Return Okno
            Next
        Catch ex As InvalidOperationException
        End Try
        Return Nothing
    End Function

    ''' <summary>Waits for the open message box, presses the named button and returns the box's text.</summary>
    Public Function Odpowiedz(Przycisk As String, Optional Sekundy As Integer = 20) As String
        Dim Okno As Form = Nothing
        Czekaj(Function()
                   Okno = OtwartyKomunikat()
                   Return Okno IsNot Nothing
               End Function, Sekundy)
        Dim Tekst = CStr(Okno.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Okno))
        Wykonaj(Okno, Sub() Okno.Controls.OfType(Of Button).First(Function(b) b.Text = Przycisk).PerformClick())
        Czekaj(Function() Okno.IsDisposed OrElse Not Okno.Visible)
        Return Tekst
    End Function

End Module
