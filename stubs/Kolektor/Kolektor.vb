' Stand-in for the handheld collector's app (a device is not rebuilt here). It connects to the
' program's listener, answers every command the program sends from a memory that it keeps in a
' JSON file (name, serial number, app version, database date, products by code, documents; read
' for each command, so that an edit stands for what was scanned meanwhile), writes the file back
' after each change, logs each command and answer, and ends when the program closes the
' connection.
'   mono Kolektor.exe <memory.json> [host=127.0.0.1] [port=4040]
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Keeps the collector's memory as one JSON-serialised PamiecKolektora. Obsluz decodes the incoming
''' UTF-8 bytes, WytnijObiekt cuts each complete JSON command out of the buffer, and Wykonaj applies
''' it to a freshly loaded memory and saves it through Zapisz when something changed. Each message
''' sent in answer to "Send" ends with character 3.
''' </summary>
Public Class PamiecKolektora
    Public Property FriendlyName As String = ""
    Public Property SerialNumber As String = ""
    Public Property AppVersion As String = ""
    Public Property DataBaseDate As String = "(brak)"
    Public Property Products As New List(Of EtDrukProduct)
    Public Property Documents As New EtDrukDocuments
End Class

Public Module Kolektor

    Private ReadOnly Opcje As New JsonSerializerOptions With {.WriteIndented = True}

    Public Function Main(Argumenty As String()) As Integer
        If Argumenty.Length < 1 Then
            Console.Error.WriteLine("Kolektor.exe <memory.json> [host] [port]")
            Return 2
        End If
        Obsluz(Argumenty(0), If(Argumenty.Length > 1, Argumenty(1), "127.0.0.1"), If(Argumenty.Length > 2, CInt(Argumenty(2)), 4040), Console.Out)
        Return 0
    End Function

    Public Function Wczytaj(Plik As String) As PamiecKolektora
        Return JsonSerializer.Deserialize(Of PamiecKolektora)(File.ReadAllText(Plik))
    End Function

    ''' <summary>Connects, answers commands until the program closes the connection.</summary>
    Public Sub Obsluz(Plik As String, Host As String, Port As Integer, Log As TextWriter)
        Using Klient As New TcpClient(Host, Port), Strumien = Klient.GetStream()
            Log.WriteLine("connected to " & Host & ":" & Port)
            Dim Dekoder = Encoding.UTF8.GetDecoder()
            Dim Bajty(4095) As Byte
            Dim Znaki(4096) As Char
            Dim Odebrane As New StringBuilder
            Do
                Dim Ile = Strumien.Read(Bajty, 0, Bajty.Length)
                If Ile = 0 Then Exit Do
                Odebrane.Append(Znaki, 0, Dekoder.GetChars(Bajty, 0, Ile, Znaki, 0))
                Dim Komenda As String = WytnijObiekt(Odebrane)
                While Komenda IsNot Nothing
                    Log.WriteLine("<< " & Komenda)
                    Dim Odpowiedz = Wykonaj(JsonSerializer.Deserialize(Of EtDrukCommand)(Komenda), Plik)
                    Log.WriteLine(">> " & Encoding.UTF8.GetString(Odpowiedz).Replace(ChrW(3), "<ETX>"))
                    Strumien.Write(Odpowiedz, 0, Odpowiedz.Length)
                    Komenda = WytnijObiekt(Odebrane)
                End While
            Loop
            Log.WriteLine("connection closed")
        End Using
    End Sub

    ''' <summary>
    ''' Takes the first whole JSON object off the received text; what stands before it (the
    ''' program's keep-alive spaces) is dropped. Returns Nothing while no object is complete.
    ''' </summary>
    Public Function WytnijObiekt(Odebrane As StringBuilder) As String
        Dim Poczatek = -1, Glebokosc = 0, WTekscie = False, Ucieczka = False
        For I = 0 To Odebrane.Length - 1
            Dim Znak = Odebrane(I)
            If WTekscie Then
                If Ucieczka Then
                    Ucieczka = False
                ElseIf Znak = "\"c Then
                    Ucieczka = True
                ElseIf Znak = """"c Then
                    WTekscie = False
                End If
            ElseIf Znak = """"c Then
                WTekscie = True
            ElseIf Znak = "{"c Then
                If Poczatek < 0 Then Poczatek = I
                Glebokosc += 1
            ElseIf Znak = "}"c AndAlso Poczatek >= 0 Then
                Glebokosc -= 1
                If Glebokosc = 0 Then
                    Dim Obiekt = Odebrane.ToString(Poczatek, I - Poczatek + 1)
                    Odebrane.Remove(0, I + 1)
                    Return Obiekt
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Function Tekst(Dane As Object) As String
        Return If(Dane Is Nothing, "", Dane.ToString)
    End Function

    Private Function Wiadomosc(Odpowiedz As String, Dane As Object) As String
        Return JsonSerializer.Serialize(New EtDrukResponse With {.Response = Odpowiedz, .Data = Dane})
    End Function

    ''' <summary>Carries out one command on the memory and returns the bytes of the answer.</summary>
    Public Function Wykonaj(Komenda As EtDrukCommand, Plik As String) As Byte()
        Dim Pamiec = Wczytaj(Plik)
        Dim Odpowiedz As String
        Select Case Komenda.Command
            Case "Status"
                Odpowiedz = Wiadomosc("Status", New EtDrukConnectedDivice With {
                    .FriendlyName = Pamiec.FriendlyName, .SerialNumber = Pamiec.SerialNumber, .AppVersion = Pamiec.AppVersion,
                    .DataBaseDate = Pamiec.DataBaseDate, .ProductsCount = Pamiec.Products.Count, .DocumentsCount = Pamiec.Documents.Documents.Count})
            Case "Product"
                Dim Produkt = JsonSerializer.Deserialize(Of EtDrukProduct)(Tekst(Komenda.Data))
                Dim Indeks = Pamiec.Products.FindIndex(Function(p) p.code = Produkt.code)
                If Indeks >= 0 Then Pamiec.Products(Indeks) = Produkt Else Pamiec.Products.Add(Produkt)
                Zapisz(Pamiec, Plik)
                Odpowiedz = Wiadomosc("Product", If(Indeks >= 0, "Updated", "Added"))
            Case "Product database date"
                Pamiec.DataBaseDate = Tekst(Komenda.Data)
                Zapisz(Pamiec, Plik)
                Odpowiedz = Wiadomosc("Product database date", "Success")
            Case "Clear database"
                Select Case Tekst(Komenda.Data)
                    Case "Products"
                        Pamiec.Products.Clear()
                    Case "Documents"
                        Pamiec.Documents.Documents.Clear()
                    Case Else
                        Return Encoding.UTF8.GetBytes(Wiadomosc("Clear database", "Error: unknown part " & Tekst(Komenda.Data)))
                End Select
                Zapisz(Pamiec, Plik)
                Odpowiedz = Wiadomosc("Clear database", "Success")
            Case "Send"
                Select Case Tekst(Komenda.Data)
                    Case "Documents"
                        Odpowiedz = Wiadomosc("Documents", Pamiec.Documents) & ChrW(3)
                    Case "ProductStream"
                        Dim Strumien As New StringBuilder
                        Strumien.Append(Wiadomosc("ProductStream", New With {.Action = "Start"})).Append(ChrW(3))
                        For Each Produkt In Pamiec.Products
                            Strumien.Append(Wiadomosc("ProductStream", Produkt)).Append(ChrW(3))
                        Next
                        Strumien.Append(Wiadomosc("ProductStream", New With {.Action = "Stop"})).Append(ChrW(3))
                        Odpowiedz = Strumien.ToString
                    Case Else
                        Odpowiedz = Wiadomosc("Send", "Error: unknown data " & Tekst(Komenda.Data))
                End Select
            Case Else
                Odpowiedz = Wiadomosc(Komenda.Command, "Error: unknown command")
        End Select
        Return Encoding.UTF8.GetBytes(Odpowiedz)
    End Function

    Public Sub Zapisz(Pamiec As PamiecKolektora, Plik As String)
        File.WriteAllText(Plik, JsonSerializer.Serialize(Pamiec, Opcje))
    End Sub

End Module
