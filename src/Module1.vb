' Holds the state shared across the application for one TCP listener, its single client and
' stream, plus helpers used throughout it. OdbierzDaneTCP is called repeatedly by a caller that
' owns the buffer and counters, and it needs StrumienTCP to be set first. Settings are kept in the
' current user's registry under a key named after NazwaApl, and window positions are saved and
' restored through that same store. The remaining functions format numbers and text into
' fixed-width fields, always with a dot as the decimal separator.
Imports System.Net.Sockets
Imports System.Threading

Module Module1

    Friend NazwaAplOld As String = "EtDruk - PC-Market"
    Friend NazwaApl As String = "EtDruk Android - PC-Market"

    Friend OknoGlowne As FormWeWy = Nothing                                                     ' Okno główne aplikacji  
    Friend SerwerTCP As TcpListener = Nothing                                                   ' Serwer, nasłuchuje połączeń
    Friend KlientTCP As TcpClient = Nothing                                                     ' Serwer na porcie x, utworzony klient (jeżeli nastąpiło połączenie)
    Friend StrumienTCP As NetworkStream = Nothing                                               ' Strumień, za pomocą którego dane są przesyłane między serwerem a klientem
    Friend JsonOptions As New Text.Json.JsonSerializerOptions

    Friend JestPodlaczonyKolektor As Boolean = False                                            ' Czy podłączono kolektora 
    Friend RozlaczKolektor As Boolean = False
    Friend PrzeladujSerwer As Boolean = False

    Friend BladSerweraTCP As String = ""

    Friend DaneKolektora As EtDrukConnectedDivice = Nothing
    ''' <summary>
    ''' Reset to zero by OdbierzDaneTCP each time data is read, so code that counts idle cycles
    ''' starts again.
    ''' </summary>
    Friend LiczTCPNoop As Integer = 0

    Friend ZamknijAplikacje As Boolean = False


    ' -----------------------------------------------------------------------------------------------------------------------------------------------
    ' -----------------------------------------------------------------------------------------------------------------------------------------------
    ' -----------------------------------------------------------------------------------------------------------------------------------------------
    ' FUNKCJE WSPÓLNE DLA APLIKACJI
    Friend Sub OdbierzDaneTCP(ByRef DaneWe() As Byte, ByRef Bufor As String, ByRef OdpKlamra As Boolean, ByRef LiczCzekaj As Integer)
        ' Reads only what is already buffered, so the loop never blocks waiting for more bytes;
        ' each chunk is appended to Bufor, which persists between calls.
        While StrumienTCP.DataAvailable
            LiczTCPNoop = 0
            Dim Liczba As Integer = StrumienTCP.Read(DaneWe, 0, DaneWe.Length)
            Bufor = Bufor + Text.Encoding.UTF8.GetString(DaneWe, 0, Liczba)
        End While

        ' A "}" anywhere counts as a complete reply, and text before the first "{" is dropped,
        ' e.g. "xx{a}" becomes "{a}". With no "}" yet, it sleeps 5 ms and bumps LiczCzekaj so the
        ' caller can limit how long it waits.
        If Bufor.IndexOf("}") >= 0 Then
            OdpKlamra = True
            If Bufor.IndexOf("{") > 0 Then
                Bufor = Bufor.Substring(Bufor.IndexOf("{"))
            End If
        Else
            Thread.Sleep(5)
            LiczCzekaj += 1
        End If

    End Sub

    Friend Sub ZapiszParam(Grupa As String, PodGrupa As String, NazwaParam As String, WartoscParam As String)
        Try
            ' CreateSubKey opens the key, or creates the whole path if it is missing. Writes
            ' always go under the current NazwaApl, never the old name, and any registry error is
            ' rethrown to the caller.
            Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\PELRIMEX\\" & NazwaApl & "\\" & Grupa & "\\" & PodGrupa, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            key.SetValue(NazwaParam, WartoscParam)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Friend Sub ZapiszParam(Grupa As String, NazwaParam As String, WartoscParam As String)
        Try
            Dim key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\\PELRIMEX\\" & NazwaApl & "\\" & Grupa, Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            key.SetValue(NazwaParam, WartoscParam)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    Friend Function OdczytParam(Grupa As String, PodGrupa As String, NazwaParam As String, WartoscDomyslna As String) As String
        Try
            ' Opens the key read-only. A missing key or a missing value both give WartoscDomyslna,
            ' and this overload never looks under the old application name.
            Dim key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\PELRIMEX\\" & NazwaApl & "\\" & Grupa & "\\" & PodGrupa, False)
            If key Is Nothing Then
                Return WartoscDomyslna
            Else
                Return key.GetValue(NazwaParam, WartoscDomyslna)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    Friend Function OdczytParam(Grupa As String, NazwaParam As String, WartoscDomyslna As String) As String
        Try
            Dim key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\PELRIMEX\\" & NazwaApl & "\\" & Grupa, False)
            If key Is Nothing Then
                ' Falls back to the NazwaAplOld key only when the whole group key is missing under
                ' the new name; if the new key exists but lacks the value, the default is
                ' returned.
                Dim key2 = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\\PELRIMEX\\" & NazwaAplOld & "\\" & Grupa, False)
                If key2 Is Nothing Then
                    Return WartoscDomyslna
                Else
                    Return key2.GetValue(NazwaParam, WartoscDomyslna)
                End If
            Else
                Return key.GetValue(NazwaParam, WartoscDomyslna)
            End If
        Catch ex As Exception
            Throw
        End Try

    End Function

    Friend Sub ZapiszTylkoPoz(ByRef Formul As Form)
        ' Minimized or maximized windows are skipped, so only a real on-screen position is stored.
        ' The integers are saved as strings.
        If Formul.WindowState = FormWindowState.Normal Then
            ZapiszParam("Ustawienia okien", Formul.Name, "Left", Formul.Left)
            ZapiszParam("Ustawienia okien", Formul.Name, "Top", Formul.Top)
        End If
    End Sub

    Friend Sub OdczytajTylkoPoz(ByRef Formul As Form)
        Dim PoprzedniLeft = Formul.Left
        Dim PoprzedniTop = Formul.Top
        ' If a stored value is not numeric, the conversion throws and the previous position is
        ' kept.
        Try
            Formul.Left = OdczytParam("Ustawienia okien", Formul.Name, "Left", PoprzedniLeft)
            Formul.Top = OdczytParam("Ustawienia okien", Formul.Name, "Top", PoprzedniTop)
        Catch ex As Exception
            Formul.Left = PoprzedniLeft
            Formul.Top = PoprzedniTop
        End Try

        ' Jeżeli okno poza ekranem główny
        If Formul.Left > Screen.PrimaryScreen.WorkingArea.Width + IIf(Screen.AllScreens.Length > 1, Screen.PrimaryScreen.WorkingArea.Width, 0) Then
            Formul.Left = 20
        End If
        If Formul.Left < IIf(Screen.AllScreens.Length > 1, -Screen.PrimaryScreen.WorkingArea.Width, 0) Then
            Formul.Left = 20
        End If
        If Formul.Top > Screen.PrimaryScreen.WorkingArea.Height + IIf(Screen.AllScreens.Length > 1, Screen.PrimaryScreen.WorkingArea.Height, 0) Then
            Formul.Top = 20
        End If
        If Formul.Top < IIf(Screen.AllScreens.Length > 1, -Screen.PrimaryScreen.WorkingArea.Height, 0) Then
            Formul.Top = 20
        End If

    End Sub

    Function NumA(Liczba As Decimal) As String
        Dim Ilosc As Integer = 0
        NumA = Liczba.ToString("F" & Ilosc)
        ' Adds decimal places until the formatted text converts back to the same value. For
        ' example, 1.5 gives "2" with F0 and "1.5" with F1.
        While Liczba <> NumA
            Ilosc += 1
            NumA = Liczba.ToString("F" & Ilosc)
        End While
        ' The round-trip comparison above parses with the current culture, and only the final text
        ' has its comma turned into a dot.
        NumA = NumA.Replace(",", ".")
    End Function

    Function NumA(Liczba As Decimal, Dlugosc As Integer) As String
        ' Pads with spaces and then cuts to exactly Dlugosc characters, so a number that is too
        ' long loses digits on the right: NumA(12.5, 3) gives "12.".
        Dim Tmp As String = NumA(Liczba).Trim + StrDup(Dlugosc, " ")
        NumA = Mid(Tmp, 1, Dlugosc)
    End Function

    Function Num2(Liczba As Decimal) As String
        ' Always two decimals, with rounding done by ToString, e.g. 1.005 formats with two places
        ' only.
        Num2 = Liczba.ToString("0.00").Replace(",", ".")
    End Function

    Function Num2(Liczba As Decimal, Dlugosc As Integer) As String
        Dim Tmp As String = Liczba.ToString("0.00").Replace(",", ".").Trim + StrDup(Dlugosc, " ")
        Num2 = Mid(Tmp, 1, Dlugosc)
    End Function

    Function Num3(Liczba As Decimal) As String
        Num3 = Liczba.ToString("0.000").Replace(",", ".")
    End Function

    Function Num3(Liczba As Decimal, Dlugosc As Integer) As String
        Dim Tmp As String = Liczba.ToString("0.000").Replace(",", ".").Trim + StrDup(Dlugosc, " ")
        Num3 = Mid(Tmp, 1, Dlugosc)
    End Function

    Function Txt(Tresc As String, Dlugosc As Integer) As String
        ' Tabs, CR and LF become spaces, and two passes of halving double spaces collapse runs of
        ' up to four spaces into one (five become two). The result is left-aligned and padded or
        ' cut to Dlugosc.
        Dim Tmp As String = Tresc.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("  ", " ").Replace("  ", " ").Trim + StrDup(Dlugosc, " ")
        Txt = Mid(Tmp, 1, Dlugosc)
    End Function

    Function Txt0(Tresc As String, Dlugosc As Integer) As String
        Dim Tmp As String = Tresc.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("  ", " ").Replace("  ", " ").Trim
        ' Right-aligned and zero-filled; overlong text keeps its rightmost characters: Txt0("42",
        ' 5) gives "00042", and Txt0("123456", 3) gives "456".
        Txt0 = Right(StrDup(Dlugosc, "0") & Tmp, Dlugosc)
    End Function

    Function TxtR(Tresc As String, Dlugosc As Integer) As String
        Dim Tmp As String = Tresc.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("  ", " ").Replace("  ", " ").Trim
        ' Like Txt0 but filled with spaces, so overlong text also loses its leftmost characters.
        TxtR = Right(StrDup(Dlugosc, " ") & Tmp, Dlugosc)
    End Function

    Function TxtL(Tresc As String, Dlugosc As Integer) As String
        Dim Tmp As String = Tresc.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("  ", " ").Replace("  ", " ").Trim & StrDup(Dlugosc, " ")
        ' Left-aligned like Txt, using Left instead of Mid, so text longer than Dlugosc is cut on
        ' the right.
        TxtL = Left(Tmp, Dlugosc)
    End Function

End Module
