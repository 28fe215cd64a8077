Imports System.Data
Imports System.Text.Json
Imports System.Text.Json.Serialization

#Region "Dokumenty Edi"
''' <summary>
''' Root object for a document list; the list starts empty, so a serialized instance with no
''' documents still carries an empty collection rather than null.
''' </summary>
Public Class EtDrukDocuments
	Public Property Documents As New List(Of EtDrukDocument)
End Class

''' <summary>
''' One document with header fields kept as strings, including the date, and its line items; unset
''' header fields stay Nothing rather than empty.
''' </summary>
Public Class EtDrukDocument
	Public Property DocType As String = Nothing
	Public Property DocNumber As String = Nothing
	Public Property DocDate As String = Nothing
	Public Property DocName As String = Nothing
	Public Property CustomerNIP As String = Nothing
	Public Property CustomerName As String = Nothing
	Public Property Items As New List(Of EtDrukDocumentItem)
End Class

''' <summary>
''' One document line; Price is nullable so a missing price stays distinct from a price of zero.
''' </summary>
Public Class EtDrukDocumentItem
	Public Property Code As String = ""
	Public Property Quantity As Decimal = 0
	Public Property Price As Decimal? = Nothing

End Class
#End Region

''' <summary>
''' Document header fields with its lines held in an untyped ArrayList; all string fields start
''' empty rather than Nothing.
''' </summary>
Public Class DokEdi
	Public PozycjeEdi As New ArrayList
	Public NIP As String = ""
	Public Data As String = ""
	Public NrDok As String = ""
	Public Nazwa As String = ""
End Class

''' <summary>
''' One document line with code, quantity and the raw text line in LiniaTxt.
''' </summary>
Public Class PozEdi
	Public Kod As String = ""
	Public Ilosc As Decimal = 0
	Public LiniaTxt As String = ""
End Class

Public Class KomunikacjaTCP
	''' <summary>
	''' Runs until ZamknijAplikacje is set, serving one collector connection at a time; each outer
	''' pass reads the address and port from configuration, so a reload or an error rebuilds the
	''' listener with current settings.
	''' </summary>
	Public Sub Start()
		Do While ZamknijAplikacje = False
			Try

				Dim Adresip As String = OdczytParam("Konfiguracja", "Adres IP", "0.0.0.0")
				Dim PortTCP As Integer = OdczytParam("Konfiguracja", "Port TCP", "4040")
				Dim Adres As Net.IPAddress = Net.IPAddress.Parse(Adresip)
				RozlaczKolektor = False
				SerwerTCP = New Net.Sockets.TcpListener(Adres, PortTCP)
				' Leaving this loop when PrzeladujSerwer is set makes the outer loop build a new
				' listener from freshly read settings.
				Do While ZamknijAplikacje = False And PrzeladujSerwer = False

					SerwerTCP.Start()
					KlientTCP = SerwerTCP.AcceptTcpClient
					StrumienTCP = KlientTCP.GetStream
					' The listener is stopped right after accepting, so no second client can
					' connect while this one is served; it restarts on the next pass.
					SerwerTCP.Stop()

					RozlaczKolektor = False
					LiczTCPNoop = 0
					' The first message announces this application's name and version as a Status
					' command; the collector is expected to reply with its own data.
					Dim SoftwareConnected As New EtDrukCommunicationSoftware
					SoftwareConnected.Name = Application.ProductName
					SoftwareConnected.Version = Application.ProductVersion
					SoftwareConnected.ExternalSoftware = "PC-Market"

					Dim CommandConnected As New EtDrukCommand
					CommandConnected.Command = "Status"
					CommandConnected.Data = SoftwareConnected

					Dim Request As String = JsonSerializer.Serialize(CommandConnected, CommandConnected.GetType, JsonOptions)
					Dim Buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(Request)
					StrumienTCP.Write(Buffer, 0, Buffer.Length)

					Dim DanePakietu As String = ""
					Dim BuforTCP As Byte() = New Byte(512) {}
					Dim PolaczenieNawiazane As Boolean = False
					Dim ZakonczOdbior As Boolean = False
					Dim WatchDogOdbior As Integer = 0
					' Waits for the reply until WatchDogOdbior, passed to OdbierzDaneTCP, reaches
					' 400; a completed packet that fails to parse clears DaneKolektora and the
					' loop keeps receiving.
					Do While WatchDogOdbior < 400
						OdbierzDaneTCP(BuforTCP, DanePakietu, ZakonczOdbior, WatchDogOdbior)
						If ZakonczOdbior Then
							Try
								Dim Odpowiedz As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(DanePakietu, JsonOptions)
								' The response's Data member is turned back into text and parsed a
								' second time to get the device details.
								DaneKolektora = JsonSerializer.Deserialize(Of EtDrukConnectedDivice)(Odpowiedz.Data.ToString, JsonOptions)
								PolaczenieNawiazane = True
								Exit Do
							Catch ex As Exception
								DaneKolektora = Nothing
							End Try
						End If
					Loop

					If PolaczenieNawiazane Then
						' Keeps the connection open, sleeping 50 ms per pass; LiczTCPNoop reaches
						' 100 after about 100 passes, so a single space byte is sent roughly every
						' 5 seconds to keep the link alive.
						Do While KlientTCP.Connected And RozlaczKolektor = False And ZamknijAplikacje = False
							Threading.Thread.Sleep(50)
							If LiczTCPNoop >= 100 Then
								StrumienTCP.WriteByte(32)
								LiczTCPNoop = 0
							Else
								LiczTCPNoop += 1
							End If
						Loop
						' A disconnect requested through RozlaczKolektor clears the device data
						' and releases the stream and client before the next accept.
						If RozlaczKolektor = True Then
							DaneKolektora = Nothing
							StrumienTCP.Dispose()
							KlientTCP.Close()
							KlientTCP.Dispose()
						End If
					Else
						' No valid reply arrived in time, so the client is dropped and the
						' listener waits for a new one.
						DaneKolektora = Nothing
						StrumienTCP.Dispose()
						KlientTCP.Close()
						KlientTCP.Dispose()
					End If
				Loop

			Catch ex As Exception
				' Any failure, including a bad address or an occupied port, clears the device data
				' and waits 1 s before the outer loop rebuilds the listener.
				DaneKolektora = Nothing
				Threading.Thread.Sleep(1000)
			End Try
		Loop
	End Sub

End Class

''' <summary>
''' Symmetric text encryption in CBC mode whose key is derived from a fixed passphrase and salt;
''' Encrypt and Decrypt must share these fields exactly, or Decrypt cannot reverse Encrypt's output.
''' </summary>
Public Class Szyfrowanie
	Private passPhrase As String = "PASSPHRASE_PLACEHOLDER"        'Hasło do zaszyfrowania i logowania
	Private saltValue As String = "SALT_PLACEHOLDER"        'Wartość do zaszyfrowania i logowania
	Private hashAlgorithm As String = "SHA1"            'Wartość do zaszyfrowania i logowania
	Private passwordIterations As Integer = 2           'Wartość do zaszyfrowania i logowania
	''' <summary>
	''' Must encode to 16 ASCII bytes to match Rijndael's default 128-bit block size.
	''' </summary>
	Private initVector As String = "IV_PLACEHOLDER16"    'Wartość do zaszyfrowania i logowania
	Private keySize As Integer = 256                'Wartość do zaszyfrowania i logowania

	' Deklaracja nowej instancji Rijndael
	' Wygenerowanie klucza z hasła, wartości hash i soli do klucza.
	' Ustawienie początkowego IV na sekwencję ustaloną.
	' UTF8 bo nie UniCode

	Function Encrypt(ByVal Tekst As String) As String
		Dim initVectorBytes As Byte()
		Dim saltValueBytes As Byte()
		Dim plainTextBytes As Byte()
		Dim keyBytes As Byte()
		Dim password As System.Security.Cryptography.PasswordDeriveBytes

		initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)
		saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)

		plainTextBytes = System.Text.Encoding.UTF8.GetBytes(Tekst)

		password = New System.Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

		' 256 / 8 requests 32 bytes, giving a 256-bit key.
		keyBytes = password.GetBytes(keySize / 8)

		Dim symmetricKey = New System.Security.Cryptography.RijndaelManaged()
		symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC
		Dim encryptor As System.Security.Cryptography.ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)

		Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
		'Tworzymy nowy intancję streamu z szyfrowaniem

		Dim cryptoStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
		cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
		' FlushFinalBlock writes the padded last block; without it the final bytes would be
		' missing from the array taken below.
		cryptoStream.FlushFinalBlock()

		Dim cipherTextBytes As Byte() = memoryStream.ToArray()

		memoryStream.Close()
		cryptoStream.Close()

		' Base64 turns the binary ciphertext into text that Decrypt accepts back through
		' Convert.FromBase64String.
		Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
		Return cipherText
	End Function

	Function Decrypt(ByVal Tekst As String) As String
		Dim initVectorBytes As Byte()
		Dim saltValueBytes As Byte()
		Dim cipherTextBytes As Byte()
		Dim keyBytes As Byte()
		Dim password As System.Security.Cryptography.PasswordDeriveBytes

		initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)
		saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)

		cipherTextBytes = Convert.FromBase64String(Tekst)

		password = New System.Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

		keyBytes = password.GetBytes(keySize / 8)

		Dim symmetricKey = New System.Security.Cryptography.RijndaelManaged()
		symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC
		Dim decryptor As System.Security.Cryptography.ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

		Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream(cipherTextBytes)

		Dim cryptoStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)

		' New Byte(n) allocates n + 1 elements; the plaintext is never longer than the padded
		' ciphertext, so the buffer is large enough, and decryptedByteCount trims the unused tail.
		Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}
		Dim decryptedByteCount As Int32 = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
		memoryStream.Close()
		cryptoStream.Close()
		Dim plainText As String = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

		Return plainText

	End Function
End Class
