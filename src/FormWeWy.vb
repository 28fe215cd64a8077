Imports System.Data.Odbc
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Public Class FormWeWy
    ''' <summary>
    ''' Abort flag shared by the send loops and the reply waits. It is set when the device reports a
    ''' format error or an "Error:" reply, when the user declines to continue after a lost reply,
    ''' and when the application closes. Wyslij clears it before it starts reading rows.
    ''' </summary>
    Dim Przerwij As Boolean = False
    ''' <summary>
    ''' KatalogEdi is the folder where received documents are written, and it always ends with a
    ''' backslash after configuration. Haslo holds the decrypted SQL password, and it becomes an
    ''' empty string when decryption fails.
    ''' </summary>
    Dim KatalogEdi, UserSQL, Haslo As String
    ''' <summary>
    ''' When True, the ODBC connection strings carry Uid/Pwd. When False, they use
    ''' Trusted_Connection=yes.
    ''' </summary>
    Dim UserPass As Boolean = False

    ''' <summary>
    ''' DSN and PolaczeniePCM are both read from the same "PolaczeniePCM" key. DSN only takes part
    ''' in the "is configured" check.
    ''' </summary>
    Dim BazaSQL, SerwerSQL, DSN, Driver, PolaczeniePCM As String
    ''' <summary>
    ''' When True, Odbierz clears documents from the device right after saving them, without asking
    ''' the user first.
    ''' </summary>
    Dim KasujBezPytania As Boolean = True
    Dim WysylajTylkoAktywne As Boolean = True   'używane przy transmisji wszystkich towarów, do pominięcia towarów z PoziomCen>0
    ''' <summary>
    ''' When False, Wyslij adds "T.Aktywny = 1" to the WHERE clause.
    ''' </summary>
    Dim WyslijUsuniete As Boolean = False       'uwzględnienie usuniętych towarów (Aktywny=0)
    ''' <summary>
    ''' Gates ButWyslijEdi_Click. If it is False, the user only gets an information message.
    ''' </summary>
    Dim EdiObsluga As Boolean = False
    Dim UzyjNazwyNiestandard As Boolean = False
    ''' <summary>
    ''' Holds the configured column name with "ó" replaced by "o" and spaces removed.
    ''' NiestandardowaNazwa uses it only when it is one of five whitelisted names.
    ''' </summary>
    Dim PoleNazwyNiestandard As String = ""
    ''' <summary>
    ''' Holds a Towar column name that is placed directly into the SQL text. WczytajKonfiguracje
    ''' only ever assigns one of four fixed names, so free text from the settings never reaches the
    ''' query.
    ''' </summary>
    Dim PoleCenaSprz As String = "CenaDet"

    ''' <summary>
    ''' DodajPozycjeEdi uses this to turn both "," and "." into the local decimal separator before
    ''' calling CDec, so "2.5" and "2,5" both parse as two and a half.
    ''' </summary>
    Private SeparatorDziesietny As String = Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator

    ''' <summary>
    ''' Runs once for the real first show. It publishes the form as the shared main window, sets the
    ''' shared JSON options, restores the window position and then loads the configuration.
    ''' </summary>
    Private Sub FormWeWy_Load(sender As Object, e As EventArgs) Handles Me.Load
        If OknoGlowne Is Me Then Exit Sub  ' Mono raises Load again when ShowInTaskbar (PokazUkryjApp) recreates the window
        PanelWysuwany.BackColor = Color.White
        LblRodzajTransm.Text = ""
        OknoGlowne = Me
        ' Case-insensitive matching lets replies whose JSON keys differ only in case still fill
        ' the response and product classes. All serialisation in this form uses these shared
        ' options.
        JsonOptions.PropertyNameCaseInsensitive = True
        JsonOptions.WriteIndented = True
        OdczytajTylkoPoz(Me)    'odczyt lewego górnego rogu okna
        WczytajKonfiguracje()
    End Sub

    ''' <summary>
    ''' Reads every setting through OdczytParam and applies it to fields and controls. If server,
    ''' database, driver or connection name is empty, it offers the configuration form, disables the
    ''' panels and stops before the listener and timer start. On success it decrypts the password,
    ''' starts the TCP listener thread when none is running, starts the status timer and finally
    ''' fills the group and warehouse lists. It is Friend, so other forms in the project can run it
    ''' again.
    ''' </summary>
    Friend Sub WczytajKonfiguracje()
        Try
            SerwerSQL = OdczytParam("Konfiguracja", "Serwer", "")
            BazaSQL = OdczytParam("Konfiguracja", "Baza", "")
            Driver = OdczytParam("Konfiguracja", "Driver", "")
            DSN = OdczytParam("Konfiguracja", "PolaczeniePCM", "")
            PolaczeniePCM = OdczytParam("Konfiguracja", "PolaczeniePCM", "")
            UserSQL = OdczytParam("Konfiguracja", "User", "")
            ' Only the exact text "UserPass" selects SQL login. Any other value, including a
            ' missing key, means Windows integrated authentication.
            If OdczytParam("Konfiguracja", "Auth", "") = "UserPass" Then UserPass = True Else UserPass = False
            ' A missing key defaults to "Wszystkie towary", which turns the PoziomCen filter off.
            ' Any other stored text turns it on for sends made "by configuration".
            If OdczytParam("Konfiguracja", "Domyślny rodzaj transmisji", "Wszystkie towary") = "Wszystkie towary" Then
                WysylajTylkoAktywne = False
            Else
                WysylajTylkoAktywne = True
            End If

            ' Or evaluates all four tests. Any one empty value is enough to treat the program as
            ' unconfigured.
            If SerwerSQL = "" Or BazaSQL = "" Or DSN = "" Or Driver = "" Then
                If System.Windows.Forms.MessageBox.Show("Program do obsługi kolektora EtDruk Android nie jest skonfigurowany" & vbNewLine & "Czy chcesz otworzyć konfigurację?", "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbYes Then
                    Dim Konfig As New FormKonfig
                    Konfig.Show()
                End If
                ' Exiting here skips the listener start and the timer. No device can connect until
                ' the settings are completed and this method runs again.
                BlokujBut()
                Exit Sub
            End If
            PanelGora.Enabled = True    ' configured by now: the panel that an unconfigured start disabled

            ' Concatenating a space before Trim turns a missing value into an empty string. An
            ' empty setting then ends up as just "\" after the next line.
            KatalogEdi = Trim(OdczytParam("Konfiguracja", "Katalog EDI", "") & " ")
            If KatalogEdi.EndsWith("\") = False Then KatalogEdi &= "\"
            ' The two texts select the wider change-detection modes used in Wyslij. Any other
            ' value, including the "nic" default, falls back to detecting only the label-relevant
            ' fields.
            If OdczytParam("Konfiguracja", "Metoda synchronizacji", "nic") = "wszystkie zmiany" Then
                RadioSyncWszystZmiany.Checked = True
            ElseIf OdczytParam("Konfiguracja", "Metoda synchronizacji", "nic") = "wszystkie zmiany poza stanem magazynu" Then
                RadioSyncZmianyPozaStanem.Checked = True
            Else
                RadioSyncZmianyIstotneEtyk.Checked = True
            End If
            ' Each of these flags is True only for the exact text "Tak". Any other stored value
            ' counts as No.
            If OdczytParam("Konfiguracja", "Kody dodatkowe", "Tak") = "Tak" Then CheckKodyDod.Checked = True Else CheckKodyDod.Checked = False
            If OdczytParam("Konfiguracja", "Kasuj bez pytania", "Tak") = "Tak" Then KasujBezPytania = True Else KasujBezPytania = False
            If OdczytParam("Konfiguracja", "Kody krótkie", "Nie") = "Tak" Then CheckKodyKrotkie.Checked = True Else CheckKodyKrotkie.Checked = False
            If OdczytParam("Konfiguracja", "Kody ważone", "Nie") = "Tak" Then CheckKodyWazone.Checked = True Else CheckKodyWazone.Checked = False
            If OdczytParam("Konfiguracja", "Wyślij także usunięte", "Nie") = "Tak" Then WyslijUsuniete = True Else WyslijUsuniete = False
            If OdczytParam("Konfiguracja", "Tow z wybranych grup", "Nie") = "Tak" Then RadioTowZGrup.Checked = True Else RadioTowWszyst.Checked = True

            If OdczytParam("Konfiguracja", "Użyj niestandardowej nazwy towaru", "Nie") = "Tak" Then UzyjNazwyNiestandard = True Else UzyjNazwyNiestandard = False
            ' For example, a stored "Skrót" becomes "Skrot". NiestandardowaNazwa then compares it
            ' lower-case, as "skrot".
            PoleNazwyNiestandard = OdczytParam("Konfiguracja", "Pole niestandardowej nazwy towaru", "").Replace("ó", "o").Replace(" ", "")
            ' The comparison is case-insensitive. For example, "Cena Hurtowa" selects CenaHurt. An
            ' empty or unknown value keeps the retail price column CenaDet.
            If OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena hurtowa" Then
                PoleCenaSprz = "CenaHurt"
            ElseIf OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena dodatkowa" Then
                PoleCenaSprz = "CenaDod"
            ElseIf OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena nocna" Then
                PoleCenaSprz = "CenaNoc"
            Else
                PoleCenaSprz = "CenaDet"
            End If

            If OdczytParam("Konfiguracja", "Uruchom zminimalizowane", "Nie") = "Tak" Then BeginInvoke(New MethodInvoker(AddressOf PokazUkryjApp)) ' after Load: Mono hangs recreating a window that is being shown
            Dim Szyfruj As New Szyfrowanie
            ' A value that cannot be decrypted leaves an empty password instead of aborting
            ' configuration. The connection attempt with that password then fails later and shows
            ' its own message.
            Try
                Haslo = Szyfruj.Decrypt(OdczytParam("Konfiguracja", "Pass", ""))
            Catch ex As Exception
                Haslo = ""
            End Try

            ' A new listener object and thread are built on every call. The thread is only started
            ' when the shared SerwerTCP is Nothing, and it runs apart from the form's thread.
            Dim KomunikacjaTCP As New KomunikacjaTCP()
            Dim WatekKomunikacji As Threading.Thread = New Threading.Thread(AddressOf KomunikacjaTCP.Start)
            If SerwerTCP Is Nothing Then WatekKomunikacji.Start() ' after Save the running listener, stopped there, starts again with the new settings
            ' The timer polls the shared DaneKolektora to notice when a device connects or
            ' disconnects (see TimerSprwTle_Tick).
            TimerSprwTle.Start()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Wystąpił błąd podczas odczytu konfiguracji" & vbNewLine & "(" & ex.Message & ")", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            BlokujBut()
            Exit Sub
        End Try
        ' Reached only after a complete, successful configuration read.
        CheckListaIMagazyny()
    End Sub

    ''' <summary>
    ''' Rebuilds the product-group checklist from Asort and the warehouse combo from Magazyn. Each
    ''' group's check state is restored from the "Asortymenty" settings section, keyed by the group
    ''' name. Any error is swallowed, so a missing database simply leaves the lists empty or partly
    ''' filled.
    ''' </summary>
    Private Sub CheckListaIMagazyny()
        Try
            CheckedListaGrup.Items.Clear()
            ComboMagazyn.Items.Clear()
            ComboMagazyn.Items.Add("<<Wybierz>>")
            ' "<<Wybierz>>" is a placeholder. Wyslij passes ComboMagazyn.Text as the warehouse
            ' name parameter, so with the placeholder still selected the query matches no
            ' warehouse.
            ComboMagazyn.Text = "<<Wybierz>>"
            CheckedListaGrup.Enabled = RadioTowZGrup.Checked

            Dim Polaczenie As New OdbcConnection
            ' The connection string matches DajPolaczenie's, but the connect timeout here is
            ' capped at 5 seconds, so an unreachable server only briefly delays startup.
            Polaczenie.ConnectionTimeout = 5
            If UserPass Then
                Polaczenie.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Uid=" & UserSQL & ";Pwd=" & Haslo & ";"
            Else
                Polaczenie.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Trusted_Connection=yes;"
            End If
            Polaczenie.Open()

            Dim Polecenie As New OdbcCommand
            Polecenie.CommandTimeout = 10
            Polecenie.Connection = Polaczenie
            Polecenie.CommandText = "SELECT AsId, Nazwa FROM Asort"
            Dim Czytniklocal As OdbcDataReader = Polecenie.ExecuteReader()
            While Czytniklocal.Read() = True
                Dim Nazwa As String = Trim(Czytniklocal.Item("Nazwa") & " ")
                ' The stored text must convert to Boolean. A malformed value throws, and that ends
                ' the whole fill silently through the outer Catch.
                CheckedListaGrup.Items.Add(Nazwa, CType(OdczytParam("Asortymenty", Nazwa, "False"), Boolean))
            End While
            Czytniklocal.Close()

            Polecenie.CommandText = "SELECT Nazwa FROM Magazyn"
            Czytniklocal = Polecenie.ExecuteReader()
            While Czytniklocal.Read() = True
                Dim Nazwa As String = Trim(Czytniklocal.Item("Nazwa") & " ")
                ComboMagazyn.Items.Add(Nazwa)
            End While
            Czytniklocal.Close()

            Try
                ' Text is set even when the stored warehouse is not among the loaded items. It is
                ' used as typed in the send query.
                ComboMagazyn.Text = OdczytParam("Konfiguracja", "Magazyn", "")
            Catch ex As Exception
                ComboMagazyn.Text = "<<Wybierz>>"
            End Try
            Polaczenie.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub RadioTow_CheckedChanged(sender As Object, e As EventArgs) Handles RadioTowWszyst.CheckedChanged, RadioTowZGrup.CheckedChanged
        ' Keeps the group list usable only in "selected groups" mode. Wyslij checks the same radio
        ' button before it applies the group filter.
        CheckedListaGrup.Enabled = RadioTowZGrup.Checked
    End Sub


    ''' <summary>
    ''' BlokujBut and OdBlokujBut bracket each long operation. They disable and enable the two
    ''' panels together, so the user cannot start a second transmission while one is running.
    ''' </summary>
    Public Sub BlokujBut()
        PanelGora.Enabled = False
        PanelWew.Enabled = False
    End Sub
    Public Sub OdBlokujBut()
        PanelGora.Enabled = True
        PanelWew.Enabled = True
    End Sub

    ''' <summary>
    ''' Returns an open connection, or Nothing after showing the error to the user. Callers must
    ''' test for Nothing, and they own the returned connection and must close it.
    ''' </summary>
    Public Function DajPolaczenie() As OdbcConnection
        Dim Polaczenie As OdbcConnection = Nothing
        Try
            Polaczenie = New OdbcConnection
            If UserPass Then
                Polaczenie.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Uid=" & UserSQL & ";Pwd=" & Haslo & ";"
            Else
                Polaczenie.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Trusted_Connection=yes;"
            End If
            Polaczenie.Open()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show("Wystąpił błąd podczas połączenia z bazą danych" & vbNewLine & "(" & ex.Message & ")", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Polaczenie = Nothing
        End Try
        Return Polaczenie
    End Function

    ''' <summary>
    ''' Returns the select-list item for the product name, optionally with a table alias such as
    ''' "T2.". With the custom-name option on and a whitelisted field, it returns a CASE expression.
    ''' For example, alias "T2." with "Skrot" gives "CASE WHEN RTRIM(T2.Skrot) = '' THEN T2.Nazwa
    ''' ELSE T2.Skrot END AS Nazwa", which falls back to the standard name when the custom field is
    ''' blank. Otherwise it returns the plain column, such as "T2.Nazwa".
    ''' </summary>
    Private Function NiestandardowaNazwa(Optional AliasTabeliIKropka As String = "") As String
        Dim Wynik As String = AliasTabeliIKropka & "Nazwa"
        ' The whitelist keeps arbitrary text from the configuration out of the SQL statement. Only
        ' these five column names are ever concatenated.
        If UzyjNazwyNiestandard AndAlso (PoleNazwyNiestandard.ToLower = "skrot" Or PoleNazwyNiestandard.ToLower = "opis1" Or PoleNazwyNiestandard.ToLower = "opis2" Or PoleNazwyNiestandard.ToLower = "opis3" Or PoleNazwyNiestandard.ToLower = "opis4") Then
            Wynik = "CASE WHEN RTRIM(" & AliasTabeliIKropka & PoleNazwyNiestandard & ") = '' THEN " & AliasTabeliIKropka & "Nazwa ELSE " & AliasTabeliIKropka & PoleNazwyNiestandard & " END AS Nazwa"
        End If
        Return Wynik
    End Function

    ''' <summary>
    ''' Controls the PoziomCen filter. WgKonfiguracji applies it only when WysylajTylkoAktywne is
    ''' set, Wszystko never applies it, and TylkoWysylajNaUrz always restricts rows to PoziomCen =
    ''' 0.
    ''' </summary>
    Public Enum JakieTowary
        WgKonfiguracji
        Wszystko
        TylkoWysylajNaUrz
    End Enum

    ''' <summary>
    ''' Zmiany sends only rows that differ from the stored copy of the device database. Wszystko
    ''' sends every row, because the comparison table stays empty and every row counts as new.
    ''' </summary>
    Public Enum TypTransmisji
        Zmiany
        Wszystko
    End Enum

    ''' <summary>
    ''' Sends products from the SQL database to the connected device. The steps run in this order:
    ''' open the database, refresh the device status, optionally clear the device, build one
    ''' filtered FROM/WHERE text shared by a count query and a data query, read the server time, and
    ''' load the previous device contents when sending changes. It then streams rows, sending each
    ''' new or changed one as a Product command and waiting for the previous command's reply before
    ''' writing the next. At the end it saves the updated copy to disk, stamps the device with the
    ''' server time and reports the added and updated counts.
    ''' </summary>
    Public Sub Wyslij(TypTransm As TypTransmisji, JakieTow As JakieTowary)
        BlokujBut()
        Dim Polaczenie As OdbcConnection = Nothing
        Try
            LblRodzajTransm.Text = "Nawiązywanie połączenia z bazą"
            ProgressBar1.Style = ProgressBarStyle.Marquee
            Polaczenie = DajPolaczenie()
            ' DajPolaczenie has already shown the error, so this branch only restores the
            ' controls.
            If Polaczenie Is Nothing Then
                OdBlokujBut()
                LblRodzajTransm.Text = ""
                ProgressBar1.Style = ProgressBarStyle.Blocks
                Exit Sub
            End If
            LblRodzajTransm.Text = ""
            ProgressBar1.Style = ProgressBarStyle.Blocks
        Catch ex As Exception
            OdBlokujBut()
            Exit Sub
        End Try

        ' StatusKolektora refreshes the labels that later steps read as state: the product count,
        ' the serial number used in the copy file name, and the database date checked against that
        ' file. If the device does not answer, nothing is sent and Pozamykaj at the end still
        ' unlocks the controls.
        If StatusKolektora() Then
            LblRodzajTransm.Text = "Przygotowanie danych do wysłania"
            ProgressBar1.Style = ProgressBarStyle.Blocks

            ' The label holds the device's product count, so "0" means the device is empty.
            ' Clearing a non-empty device before a full send turns every later command into an
            ' add.
            If TypTransm = TypTransmisji.Wszystko AndAlso LblIleTowarow.Text <> "0" Then
                If MessageBox.Show("Wybrano wysłanie wszystkich" & IIf(WysylajTylkoAktywne, " aktywnych", "") & " towarów, a w kolektorze znajdują się już jakieś towary." & vbNewLine & "Czy chcesz usunąć z kolektora dotychczasowe towary, aby transmisja była szybsza?", "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' On success KasujBaze refreshes the status itself, so LblIleTowarow is "0"
                    ' afterwards. Its date reset also makes any old copy file stale.
                    KasujBaze()
                End If
            End If

            Try
                Dim Polecenie As New OdbcCommand
                Polecenie.Connection = Polaczenie
                Polecenie.CommandTimeout = 5
                Dim Czytniklocal As OdbcDataReader = Nothing
                Dim Zapytanie As String
                ProgressBar1.Value = 0

                ' Zapytanie collects the FROM and WHERE part once. Both the count query and the
                ' data query reuse it, so the progress bar's maximum equals the number of rows
                ' read.
                Zapytanie = "FROM" & vbNewLine
                If CheckKodyDod.Checked Then    'rozbijanie towarów na wiele pozycji po kodach dodatkowych
                    ' The first branch of the UNION gives each product under its main code. The
                    ' second adds one row per extra code from KodDod, priced at the level chosen
                    ' by KD2.PoziomCen times IleWKodzie. For example, level 2 with CenaHurt 10.00
                    ' and IleWKodzie 6 gives a net 60.00 for that code. UNION drops rows identical
                    ' in every column, and Kod is cast to varchar so both branches have the same
                    ' type.
                    Zapytanie &= "(" & vbNewLine &
                                 "	SELECT    TowId" & vbNewLine &
                                 "			, AsId" & vbNewLine &
                                 "			, CAST(Kod AS varchar) AS Kod" & vbNewLine &
                                 "			, " & NiestandardowaNazwa() & vbNewLine &
                                 "			, " & PoleCenaSprz & " AS CenaDet" & vbNewLine &
                                 "			, Stawka" & vbNewLine &
                                 "			, CenaEw" & vbNewLine &
                                 "			, JMId" & vbNewLine &
                                 "			, CKU" & vbNewLine &
                                 "			, PoziomCen" & vbNewLine &
                                 "			, IleWCalosci" & vbNewLine &
                                 "			, Zmiana" & vbNewLine &
                                 "			, Aktywny" & vbNewLine &
                                 "			, Producent" & vbNewLine &
                                 "	FROM      Towar AS T1 WITH (NOLOCK)" & vbNewLine &
                                 "	UNION" & vbNewLine &
                                 "	SELECT    T2.TowId" & vbNewLine &
                                 "			, T2.AsId" & vbNewLine &
                                 "			, CAST(KD2.Kod AS varchar) AS Kod" & vbNewLine &
                                 "			, " & NiestandardowaNazwa("T2.") & vbNewLine &
                                 "			, CASE WHEN KD2.PoziomCen = 1 THEN T2." & PoleCenaSprz & " WHEN KD2.PoziomCen = 2 THEN T2.CenaHurt WHEN KD2.PoziomCen = 3 THEN T2.CenaNoc WHEN KD2.PoziomCen = 4 THEN T2.CenaDod ELSE 0 END * IleWKodzie AS CenaDet" & vbNewLine &
                                 "			, T2.Stawka" & vbNewLine &
                                 "			, T2.CenaEw" & vbNewLine &
                                 "			, T2.JMId" & vbNewLine &
                                 "			, T2.CKU" & vbNewLine &
                                 "			, T2.PoziomCen" & vbNewLine &
                                 "			, T2.IleWCalosci" & vbNewLine &
                                 "			, T2.Zmiana" & vbNewLine &
                                 "			, T2.Aktywny" & vbNewLine &
                                 "			, T2.Producent" & vbNewLine &
                                 "	FROM         Towar AS T2 WITH (NOLOCK)" & vbNewLine &
                                 "	INNER JOIN   KodDod AS KD2 WITH (NOLOCK) ON T2.TowId = KD2.TowId" & vbNewLine &
                                 ")" & vbNewLine &
                                 "AS T" & vbNewLine
                Else
                    ' Without extra codes, each product appears once, under its main code only.
                    Zapytanie &= "(" & vbNewLine &
                                 "	SELECT    TowId" & vbNewLine &
                                 "			, AsId" & vbNewLine &
                                 "			, CAST(Kod AS varchar) AS Kod" & vbNewLine &
                                 "			, " & NiestandardowaNazwa() & vbNewLine &
                                 "			, " & PoleCenaSprz & " AS CenaDet" & vbNewLine &
                                 "			, Stawka" & vbNewLine &
                                 "			, CenaEw" & vbNewLine &
                                 "			, JMId" & vbNewLine &
                                 "			, CKU" & vbNewLine &
                                 "			, PoziomCen" & vbNewLine &
                                 "			, IleWCalosci" & vbNewLine &
                                 "			, Zmiana" & vbNewLine &
                                 "			, Aktywny" & vbNewLine &
                                 "			, Producent" & vbNewLine &
                                 "	FROM      Towar AS T1 WITH (NOLOCK)" & vbNewLine &
                                 ")" & vbNewLine &
                                 "AS T" & vbNewLine
                End If

                ' Istw is an inner join, so a product with no stock row is left out. The filter on
                ' its warehouse is applied just below. The producer and the note-based conversion
                ' unit are left joins, and when missing they become empty strings in the data
                ' query.
                Zapytanie &= "INNER JOIN JM WITH (NOLOCK) ON T.JMId = JM.JMId" & vbNewLine &
                             "INNER JOIN Istw AS S WITH (NOLOCK) ON T.TowId = S.TowId" & vbNewLine &
                             "LEFT JOIN Kontrahent AS K WITH (NOLOCK) ON T.Producent = K.KontrId" & vbNewLine &
                             "LEFT JOIN Notatki AS N WITH (NOLOCK) ON T.TowId = N.TowId AND N.Kolejnosc = 147" & vbNewLine &
                             "LEFT JOIN JM AS J WITH (NOLOCK) ON N.Tekst = J.JMId " & vbNewLine
                ' ODBC binds the "?" markers by position, not by name. The warehouse parameter
                ' must be added first, then the group names in the order of their markers. This
                ' bracket is closed after the optional group filter.
                Zapytanie &= "WHERE (S.MagId IN ( SELECT MagId FROM Magazyn WITH (NOLOCK) WHERE Nazwa = ? ) " & vbNewLine
                Polecenie.Parameters.AddWithValue("@Magazyn", ComboMagazyn.Text)
                If WyslijUsuniete = False Then Zapytanie &= " AND T.Aktywny = 1 " & vbNewLine
                ' Unless short codes are allowed, codes shorter than 8 characters are excluded.
                If CheckKodyKrotkie.Checked = False Then Zapytanie &= " AND LEN(T.Kod)>=8 " & vbNewLine
                ' Unless the option is on, codes whose 13th character is "?" are excluded.
                If CheckKodyWazone.Checked = False Then Zapytanie &= " AND SUBSTRING(T.Kod,13,1) <> '?' " & vbNewLine
                ' For example, the "active only" button always restricts rows to PoziomCen = 0.
                ' The "by configuration" send does so only when WysylajTylkoAktywne is True, and
                ' the "everything" button never does.
                If JakieTow = JakieTowary.TylkoWysylajNaUrz Then
                    Zapytanie &= " AND T.PoziomCen = 0 " & vbNewLine
                ElseIf JakieTow = JakieTowary.WgKonfiguracji AndAlso WysylajTylkoAktywne Then
                    Zapytanie &= " AND T.PoziomCen = 0 " & vbNewLine
                End If
                ' With "selected groups" chosen but nothing checked, no group filter is added and
                ' all groups are sent.
                If RadioTowZGrup.Checked And CheckedListaGrup.CheckedItems.Count > 0 Then
                    Dim Lacznik As String = " Nazwa = "
                    Zapytanie &= " AND T.AsId IN ( SELECT AsId FROM Asort WITH (NOLOCK) WHERE "
                    ' For two checked groups, this builds "Nazwa = ? OR Nazwa = ?", with one
                    ' parameter appended per marker in the same order.
                    For Each It In CheckedListaGrup.CheckedItems
                        Zapytanie &= Lacznik & "?"
                        Polecenie.Parameters.AddWithValue("@Grupa", It.ToString)
                        Lacznik = " OR Nazwa = "
                    Next
                    Zapytanie &= " ) " & vbNewLine
                End If
                Zapytanie &= " ) " & vbNewLine

                Dim ZapytanieIleWierszy As String = "SELECT COUNT(*) AS ILE " & Zapytanie
                ' Gross price is the net price times (1 + Stawka/10000), rounded to 2 places. For
                ' example, a net 10.00 with Stawka 2300 gives 12.30. A negative Stawka adds no tax
                ' and is labelled "zw.". CONVERT style 120 gives "yyyy-mm-dd hh:mi:ss", which the
                ' reader below stores as text.
                Dim ZapytanieDane As String = "SELECT  T.Kod, " & vbNewLine &
                            "		T.Nazwa, " & vbNewLine &
                            "		CAST(ROUND(T.CenaDet * (1 + CASE WHEN T.Stawka < 0 THEN CAST(0 AS decimal) ELSE CAST(T.Stawka AS decimal) / 10000 END), 2) AS decimal(8, 2)) AS CenaDet," & vbNewLine &
                            "		CAST(T.CenaEw AS decimal(8, 2)) AS CenaZak, " & vbNewLine &
                            "		CAST(S.StanMag AS decimal(12, 3)) AS Stan, " & vbNewLine &
                            "		CASE WHEN T.Stawka < 0 THEN 'zw.' ELSE CAST(T.Stawka / 100 AS varchar) + '%' END AS VAT, " & vbNewLine &
                            "		JM.Nazwa AS JM, " & vbNewLine &
                            "		CKU, " & vbNewLine &
                            "		T.TowId AS Id, " & vbNewLine &
                            "		T.IleWCalosci AS Przelicznik, " & vbNewLine &
                            "		CONVERT(VARCHAR(19), T.Zmiana , 120) AS CzasMod, " & vbNewLine &
                            "		ISNULL(K.Nazwa,'') AS Producent," & vbNewLine &
                            "		ISNULL(J.Nazwa,'') AS JednostkaPrzelicz" & vbNewLine
                ZapytanieDane &= Zapytanie

                ' The server's clock is read on a separate connection before any data is read, and
                ' the same value later becomes both the device's database date and the first line
                ' of the copy file. If it cannot be read, Date.MinValue skips the date command at
                ' the end.
                Dim CzasSerwera As Date = Now
                Application.DoEvents()
                Try
                    Dim Polaczenielocal As OdbcConnection = DajPolaczenie()
                    Dim Polecenielocal As OdbcCommand = New OdbcCommand
                    Polecenielocal.Connection = Polaczenielocal
                    Polecenielocal.CommandTimeout = 5
                    Polecenielocal.CommandText = "SELECT GETDATE() AS DataCzasSerwera"
                    CzasSerwera = CDate(Polecenielocal.ExecuteScalar)
                    Polaczenielocal.Close()
                Catch ex As Exception
                    CzasSerwera = Date.MinValue
                End Try

                Polecenie.CommandText = ZapytanieIleWierszy
                ' The count comes from the same FROM/WHERE text, so it matches the rows the data
                ' query returns.
                Dim IleWierszy As Integer = CInt(Polecenie.ExecuteScalar)
                ProgressBar1.Maximum = IleWierszy

                ' In-memory copy of what the device holds. The column order must match the
                ' positional Rows.Add calls here and in PobierzBazeZKolektora, and also the
                ' tab-separated field order that ZapiszBazeDoPliku writes and PobierzBazeZPliku
                ' reads back.
                Dim DaneDotychczasowe As DataTable
                DaneDotychczasowe = New DataTable
                DaneDotychczasowe.Columns.Add("code", GetType([String]))
                DaneDotychczasowe.Columns.Add("name", GetType([String]))
                DaneDotychczasowe.Columns.Add("selling_price", GetType([Decimal]))
                DaneDotychczasowe.Columns.Add("purchase_price", GetType([Decimal]))
                DaneDotychczasowe.Columns.Add("stock", GetType([Decimal]))
                DaneDotychczasowe.Columns.Add("vat_rate", GetType([String]))
                DaneDotychczasowe.Columns.Add("unit", GetType([String]))
                DaneDotychczasowe.Columns.Add("group", GetType([String]))
                DaneDotychczasowe.Columns.Add("manufacturer", GetType([String]))
                DaneDotychczasowe.Columns.Add("conversion_unit", GetType([String]))
                DaneDotychczasowe.Columns.Add("conversion_factor", GetType([Decimal]))
                DaneDotychczasowe.Columns.Add("last_store_update", GetType([String]))
                DaneDotychczasowe.Columns.Add("cku", GetType([String]))
                DaneDotychczasowe.Columns.Add("plu", GetType([String]))
                DaneDotychczasowe.Columns.Add("symbol", GetType([String]))
                DaneDotychczasowe.Columns.Add("index", GetType([String]))
                DaneDotychczasowe.Columns.Add("id", GetType([String]))

                ' The code is the key. Rows.Find locates a product's previous state, and adding a
                ' second row with the same code throws a ConstraintException.
                DaneDotychczasowe.PrimaryKey = New DataColumn() {DaneDotychczasowe.Columns(0)}

                ' When sending changes to an empty device, the mode becomes a full send, because
                ' there is nothing to compare against.
                If TypTransm = TypTransmisji.Zmiany Then
                    If LblIleTowarow.Text = "0" Then
                        TypTransm = TypTransmisji.Wszystko
                    Else
                        LblRodzajTransm.Text = "Sprawdzenie kopii bazy kolektora"
                        ProgressBar1.Style = ProgressBarStyle.Marquee
                        Application.DoEvents()
                        ' The copy file is named after the device's serial number. It is read when
                        ' it exists, and PobierzBazeZPliku itself falls back to streaming from the
                        ' device when the file's date does not match. Without the file, the whole
                        ' product list is streamed from the device.
                        If IO.File.Exists(IO.Path.GetDirectoryName(Application.LocalUserAppDataPath) & "\Baza " & LblNumerSeryjny.Text & ".txt") Then
                            PobierzBazeZPliku(DaneDotychczasowe)
                        Else
                            PobierzBazeZKolektora(DaneDotychczasowe)
                        End If
                    End If
                End If

                LblRodzajTransm.Text = "Sprawdzenie kopii bazy kolektora"
                ProgressBar1.Style = ProgressBarStyle.Blocks
                ' The maximum is set again because loading the previous contents changed it.
                ProgressBar1.Maximum = IleWierszy
                Application.DoEvents()

                Polecenie.CommandText = ZapytanieDane
                Czytniklocal = Polecenie.ExecuteReader()
                ' An empty result ends the send before the copy file is rewritten.
                If Czytniklocal.HasRows = False Then
                    MessageBox.Show("Brak danych do wysłania", "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Czytniklocal.Close()
                    Polaczenie.Close()
                    Pozamykaj()
                    Exit Sub
                End If

                Dim IleDodanoTow As Integer = 0
                Dim IleZmodyfTow As Integer = 0
                ' Reset for this run. The read loop and every reply wait stop as soon as it
                ' becomes True.
                Przerwij = False
                Dim LiczTow As Integer = 0
                Dim LiczKomend As Integer = 0

                Dim StareDane As DataRow = Nothing
                Dim ZmienionoCos, WyslanoTowar, PierwszyWiersz As Boolean
                ' The reader's column names are checked once, on the first row, and the results
                ' are kept in the Istnieje flags. Fields are then read only when their column
                ' exists. The query above selects no Grupa, PLU, Symbol or Indeks column, so those
                ' fields stay unset.
                PierwszyWiersz = True
                ZmienionoCos = True
                WyslanoTowar = False
                Dim IstniejeCenaDet As Boolean = False 'czy w danych jest cena detaliczna
                Dim IstniejeCenaZak As Boolean = False 'czy w danych jest cena zakupu
                Dim IstniejeStan As Boolean = False
                Dim IstniejeJM As Boolean = False
                Dim IstniejeJednostkaPrzelicz As Boolean = False
                Dim IstniejeGrupa As Boolean = False
                Dim IstniejeVAT As Boolean = False
                Dim IstniejePrzelicznik As Boolean = False
                Dim IstniejeCzasMod As Boolean = False
                Dim IstniejeCKU As Boolean = False
                Dim IstniejePLU As Boolean = False
                Dim IstniejeProducent As Boolean = False
                Dim IstniejeSymbol As Boolean = False
                Dim IstniejeIndeks As Boolean = False
                Dim IstniejeId As Boolean = False

                While Czytniklocal.Read = True And Przerwij = False
                    If PierwszyWiersz Then
                        PierwszyWiersz = False
                        For I = 0 To Czytniklocal.FieldCount - 1
                            If Czytniklocal.GetName(I).ToLower = "cenadet" Then IstniejeCenaDet = True
                            If Czytniklocal.GetName(I).ToLower = "cenazak" Then IstniejeCenaZak = True
                            If Czytniklocal.GetName(I).ToLower = "stan" Then IstniejeStan = True
                            If Czytniklocal.GetName(I).ToLower = "jm" Then IstniejeJM = True
                            If Czytniklocal.GetName(I).ToLower = "grupa" Then IstniejeGrupa = True
                            If Czytniklocal.GetName(I).ToLower = "przelicznik" Then IstniejePrzelicznik = True
                            If Czytniklocal.GetName(I).ToLower = "jednostkaprzelicz" Then IstniejeJednostkaPrzelicz = True
                            If Czytniklocal.GetName(I).ToLower = "producent" Then IstniejeProducent = True
                            If Czytniklocal.GetName(I).ToLower = "czasmod" Then IstniejeCzasMod = True
                            If Czytniklocal.GetName(I).ToLower = "cku" Then IstniejeCKU = True
                            If Czytniklocal.GetName(I).ToLower = "plu" Then IstniejePLU = True
                            If Czytniklocal.GetName(I).ToLower = "vat" Then IstniejeVAT = True
                            If Czytniklocal.GetName(I).ToLower = "symbol" Then IstniejeSymbol = True
                            If Czytniklocal.GetName(I).ToLower = "indeks" Then IstniejeIndeks = True
                            If Czytniklocal.GetName(I).ToLower = "id" Then IstniejeId = True
                        Next
                    End If

                    Dim dane = New EtDrukProduct
                    ' Carriage returns and line feeds are removed from the code. The code is the
                    ' table key and is written on a single line of the copy file.
                    dane.code = Czytniklocal("Kod").ToString.Replace(vbCr, "").Replace(vbLf, "")
                    dane.name = Maz2Win(Czytniklocal("Nazwa"))
                    If IstniejeCenaDet Then If Not Czytniklocal("CenaDet") Is DBNull.Value Then dane.selling_price = CDec(Czytniklocal("CenaDet"))
                    If IstniejeCenaZak Then If Not Czytniklocal("CenaZak") Is DBNull.Value Then dane.purchase_price = CDec(Czytniklocal("CenaZak"))
                    If IstniejeStan Then If Not Czytniklocal("Stan") Is DBNull.Value Then dane.stock = CDec(Czytniklocal("Stan"))
                    If IstniejeGrupa Then If Not Czytniklocal("Grupa") Is DBNull.Value Then dane.group = Czytniklocal("Grupa")
                    If IstniejeJM Then If Not Czytniklocal("JM") Is DBNull.Value Then dane.unit = Maz2Win(Czytniklocal("JM"))
                    If IstniejePrzelicznik Then If Not Czytniklocal("Przelicznik") Is DBNull.Value Then dane.conversion_factor = CDec(Czytniklocal("Przelicznik"))
                    If IstniejeJednostkaPrzelicz Then If Not Czytniklocal("JednostkaPrzelicz") Is DBNull.Value Then dane.conversion_unit = Maz2Win(Czytniklocal("JednostkaPrzelicz"))
                    If IstniejeProducent Then If Not Czytniklocal("Producent") Is DBNull.Value Then dane.manufacturer = Maz2Win(Czytniklocal("Producent"))
                    If IstniejeCKU Then If Not Czytniklocal("CKU") Is DBNull.Value Then dane.cku = Czytniklocal("CKU")
                    If IstniejePLU Then If Not Czytniklocal("PLU") Is DBNull.Value Then dane.plu = Czytniklocal("PLU")
                    If IstniejeVAT Then If Not Czytniklocal("VAT") Is DBNull.Value Then dane.vat_rate = Czytniklocal("VAT")
                    ' The query sends CzasMod as text, so the string branch is the usual one. The
                    ' date branches format a date value into the same text form.
                    If IstniejeCzasMod Then
                        If Not Czytniklocal("CzasMod") Is DBNull.Value Then
                            If Czytniklocal("CzasMod").GetType.ToString = "System.String" Then
                                dane.last_store_update = Czytniklocal("CzasMod")
                            ElseIf Czytniklocal("CzasMod").GetType.ToString = "System.Date" Then
                                dane.last_store_update = CDate(Czytniklocal("CzasMod")).ToString("yyyy-MM-dd")
                            ElseIf Czytniklocal("CzasMod").GetType.ToString = "System.DateTime" Then
                                dane.last_store_update = CDate(Czytniklocal("CzasMod")).ToString("yyyy-MM-dd HH:mm:ss")
                            Else
                                dane.last_store_update = ""
                            End If
                        End If
                    End If
                    If IstniejeSymbol Then If Not Czytniklocal("Symbol") Is DBNull.Value Then dane.symbol = Czytniklocal("Symbol")
                    If IstniejeIndeks Then If Not Czytniklocal("Indeks") Is DBNull.Value Then dane.index = Czytniklocal("Indeks")
                    If IstniejeId Then If Not Czytniklocal("Id") Is DBNull.Value Then dane.id = Czytniklocal("Id")

                    ' A product not found in the copy is always sent. For products that are found,
                    ' the flag is recalculated field by field below.
                    ZmienionoCos = True
                    StareDane = DaneDotychczasowe.Rows.Find(dane.code)
                    If StareDane Is Nothing Then
                        ' New products are added to the copy, so the file saved at the end lists
                        ' them. Missing text fields are stored as empty strings, because the
                        ' comparisons below use empty strings for Nothing.
                        DaneDotychczasowe.Rows.Add(dane.code.ToString, dane.name.ToString, dane.selling_price, dane.purchase_price, dane.stock, If(dane.vat_rate Is Nothing, "", dane.vat_rate.ToString), If(dane.unit Is Nothing, "", dane.unit.ToString), If(dane.group Is Nothing, "", dane.group.ToString), If(dane.manufacturer Is Nothing, "", dane.manufacturer.ToString), If(dane.conversion_unit Is Nothing, "", dane.conversion_unit.ToString),
                                    dane.conversion_factor, If(dane.last_store_update Is Nothing, "", dane.last_store_update.ToString), If(dane.cku Is Nothing, "", dane.cku.ToString), If(dane.plu Is Nothing, "", dane.plu.ToString), If(dane.symbol Is Nothing, "", dane.symbol.ToString), If(dane.index Is Nothing, "", dane.index.ToString), If(dane.id Is Nothing, "", dane.id.ToString))
                    Else
                        ' These fields are compared in every synchronisation mode. Each difference
                        ' is written back into the copy and marks the row to be sent.
                        ZmienionoCos = False
                        If StareDane("selling_price") <> dane.selling_price Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("selling_price") = dane.selling_price
                            ZmienionoCos = True
                        End If
                        If StareDane("name").ToString <> dane.name.ToString Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("name") = dane.name.ToString
                            ZmienionoCos = True
                        End If
                        If StareDane("vat_rate").ToString <> If(dane.vat_rate Is Nothing, "", dane.vat_rate.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("vat_rate") = If(dane.vat_rate Is Nothing, "", dane.vat_rate.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("unit").ToString <> If(dane.unit Is Nothing, "", dane.unit.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("unit") = If(dane.unit Is Nothing, "", dane.unit.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("group").ToString <> If(dane.group Is Nothing, "", dane.group.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("group") = If(dane.group Is Nothing, "", dane.group.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("manufacturer").ToString <> If(dane.manufacturer Is Nothing, "", dane.manufacturer.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("manufacturer") = If(dane.manufacturer Is Nothing, "", dane.manufacturer.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("conversion_unit").ToString <> If(dane.conversion_unit Is Nothing, "", dane.conversion_unit.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("conversion_unit") = If(dane.conversion_unit Is Nothing, "", dane.conversion_unit.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("conversion_factor") <> dane.conversion_factor Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("conversion_factor") = dane.conversion_factor
                            ZmienionoCos = True
                        End If
                        If StareDane("cku").ToString <> If(dane.cku Is Nothing, "", dane.cku.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("cku") = If(dane.cku Is Nothing, "", dane.cku.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("plu").ToString <> If(dane.plu Is Nothing, "", dane.plu.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("plu") = If(dane.plu Is Nothing, "", dane.plu.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("symbol").ToString <> If(dane.symbol Is Nothing, "", dane.symbol.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("symbol") = If(dane.symbol Is Nothing, "", dane.symbol.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("index").ToString <> If(dane.index Is Nothing, "", dane.index.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("index") = If(dane.index Is Nothing, "", dane.index.ToString)
                            ZmienionoCos = True
                        End If
                        If StareDane("id").ToString <> If(dane.id Is Nothing, "", dane.id.ToString) Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("id") = If(dane.id Is Nothing, "", dane.id.ToString)
                            ZmienionoCos = True
                        End If

                        ' Purchase price is compared only when nothing else has changed, and only
                        ' in the two wider modes. For example, in "all changes except stock", a
                        ' row whose only difference is purchase price is still sent, while one
                        ' whose only difference is stock is not.
                        If ZmienionoCos = False AndAlso (RadioSyncZmianyPozaStanem.Checked Or RadioSyncWszystZmiany.Checked) AndAlso StareDane("purchase_price") <> dane.purchase_price Then
                            DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("purchase_price") = dane.purchase_price
                            ZmienionoCos = True
                        End If
                        ' Stock and last-modified time count as changes only in the "all changes"
                        ' mode.
                        If ZmienionoCos = False AndAlso RadioSyncWszystZmiany.Checked Then
                            If StareDane("stock") <> dane.stock Then
                                DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("stock") = dane.stock
                                ZmienionoCos = True
                            End If
                            If StareDane("last_store_update").ToString <> If(dane.last_store_update Is Nothing, "", dane.last_store_update.ToString) Then
                                DaneDotychczasowe.Rows(DaneDotychczasowe.Rows.IndexOf(StareDane))("last_store_update") = If(dane.last_store_update Is Nothing, "", dane.last_store_update.ToString)
                                ZmienionoCos = True
                            End If
                        End If
                    End If
                    ' At most one command is unacknowledged at a time. Before writing command N,
                    ' the loop waits for the reply to command N-1. The first command (LiczKomend =
                    ' 0) skips the wait.
                    If ZmienionoCos Then
                        Dim EtDrukCmd As New EtDrukCommand
                        EtDrukCmd.Command = "Product"
                        EtDrukCmd.Data = dane
                        Dim tKomenda = JsonSerializer.Serialize(EtDrukCmd, EtDrukCmd.GetType(), JsonOptions)
                        Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
                        Dim tRecvDane = ""
                        Dim DaneWe(512) As Byte
                        Dim DaneOdebrano As Boolean = False
                        Dim OtrzymanoPozPojedyncza As Boolean = False
                        Dim OdebrIter As Integer = 0
                        ' Each pass asks OdbierzDaneTCP for a complete reply, passing the
                        ' iteration counter. The wait ends on a recognised reply, on Przerwij, or
                        ' after 400 iterations.
                        While LiczKomend > 0 And OdebrIter < 400 And Przerwij = False
                            OdbierzDaneTCP(DaneWe, tRecvDane, OtrzymanoPozPojedyncza, OdebrIter)
                            If OtrzymanoPozPojedyncza Then 'odebrano dane- może być
                                Try
                                    Dim Odpowiedz As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(tRecvDane, JsonOptions)
                                    ' Replies of another kind are discarded and the wait
                                    ' continues. Product replies are matched by substring: "Added"
                                    ' and "Updated" are counted, and the two error texts abort the
                                    ' transmission.
                                    If Odpowiedz.Response = "Product" Then
                                        If Odpowiedz.Data.ToString.IndexOf("Added") >= 0 Then
                                            DaneOdebrano = True
                                            IleDodanoTow += 1
                                            Exit While
                                        ElseIf Odpowiedz.Data.ToString.IndexOf("Updated") >= 0 Then
                                            DaneOdebrano = True
                                            IleZmodyfTow += 1
                                            Exit While
                                        ElseIf Odpowiedz.Data.ToString.IndexOf("Incorect format") >= 0 Then
                                            DaneOdebrano = True
                                            MessageBox.Show("Nieprawidłowy format bazy danych.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                            Przerwij = True
                                            Exit While
                                        ElseIf Odpowiedz.Data.ToString.IndexOf("Error:") >= 0 Then
                                            DaneOdebrano = True
                                            MessageBox.Show(Odpowiedz.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                            Przerwij = True
                                            Exit While
                                        Else
                                            ' A Product reply with unrecognised data costs one
                                            ' iteration plus a 1 ms pause.
                                            Thread.Sleep(1)
                                            OdebrIter += 1
                                        End If
                                    Else
                                        tRecvDane = ""
                                    End If
                                Catch ex As Exception
                                    ' Text that is not valid JSON is dropped, so a partial or
                                    ' corrupt reply does not end the wait.
                                    tRecvDane = ""
                                End Try
                            End If
                        End While
                        ' With no reply, the user chooses whether to continue. The message shows
                        ' the rows processed so far and the iterations used. The command built for
                        ' the current row is still written below, and choosing No stops the loop
                        ' before the next row.
                        If LiczKomend > 0 AndAlso DaneOdebrano = False Then
                            If MessageBox.Show("Utracono połączenie z kolektorem" & vbNewLine & "Czy kontynułować wysyłanie towarów " & LiczTow & " / " & OdebrIter, "Błąd", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                                Przerwij = True
                            End If
                        End If
                        ' The command is UTF-8 JSON. LiczTCPNoop is zeroed after every write, as
                        ' at each write site in this form.
                        StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
                        LiczTCPNoop = 0
                        WyslanoTowar = True
                        LiczKomend += 1
                    End If
                    ' Counts every row read, sent or not, so progress follows the query's row
                    ' count.
                    LiczTow += 1

                    ProgressBar1.Value = LiczTow
                    LblRodzajTransm.Text = IIf(TypTransm = TypTransmisji.Zmiany, "Sprawdzenie zmian i wysyłanie danych ", "Wysyłanie danych ") & LiczTow & " / " & IleWierszy
                    Application.DoEvents()
                End While

                ' The reply to the last command has not been read inside the loop, so it is
                ' awaited here with the same rules.
                If WyslanoTowar Then
                    Dim OdebrIter As Integer = 0
                    Dim DaneWe(512) As Byte
                    Dim tRecvDane = ""
                    Dim DaneOdebrano As Boolean = False
                    Dim OtrzymanoPozPojedyncza As Boolean = False
                    While LiczKomend > 0 And OdebrIter < 400 And Przerwij = False
                        OdbierzDaneTCP(DaneWe, tRecvDane, OtrzymanoPozPojedyncza, OdebrIter)
                        If OtrzymanoPozPojedyncza Then 'odebrano dane- może być
                            Try
                                Dim Dane As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(tRecvDane, JsonOptions)
                                If Dane.Response = "Product" Then
                                    If Dane.Data.ToString.IndexOf("Added") >= 0 Then
                                        DaneOdebrano = True
                                        IleDodanoTow += 1
                                        Exit While
                                    ElseIf Dane.Data.ToString.IndexOf("Updated") >= 0 Then
                                        DaneOdebrano = True
                                        IleZmodyfTow += 1
                                        Exit While
                                    ElseIf Dane.Data.ToString.IndexOf("Incorect format") >= 0 Then
                                        DaneOdebrano = True
                                        MessageBox.Show("Nieprawidłowy format bazy danych.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Przerwij = True
                                        Exit While
                                    ElseIf Dane.Data.ToString.IndexOf("Error:") >= 0 Then
                                        DaneOdebrano = True
                                        MessageBox.Show(Dane.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                        Przerwij = True
                                        Exit While
                                    Else
                                        Thread.Sleep(1)
                                        OdebrIter += 1
                                    End If
                                Else
                                    tRecvDane = ""
                                End If
                            Catch ex As Exception
                                tRecvDane = ""
                            End Try
                        End If
                    End While
                    If LiczKomend > 0 AndAlso DaneOdebrano = False Then
                        If MessageBox.Show("Utracono połączenie z kolektorem" & vbNewLine & "Czy kontynułować wysyłanie towarów", "Błąd", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then
                            Przerwij = True
                        End If
                    End If
                End If

                ' The copy is saved even after an abort, stamped with the server time. If that
                ' time could not be read, it is stamped with Date.MinValue ("0001-01-01
                ' 00:00:00").
                ZapiszBazeDoPliku(DaneDotychczasowe, CzasSerwera)
                BringToFront()
                Activate()
                LblRodzajTransm.Text = "Wysyłanie danych - zakończone"
                ' The device's database date is updated only after a complete, uninterrupted send.
                If Not Przerwij Then
                    Dim ZapDodTekst As String = "."
                    ' The same timestamp written to the copy file is sent here. On the next change
                    ' send, PobierzBazeZPliku compares the device's date with the file's first
                    ' line to decide whether the file can be trusted.
                    If CzasSerwera <> Date.MinValue Then
                        Dim EtDrukCmd As New EtDrukCommand
                        EtDrukCmd.Command = "Product database date"
                        EtDrukCmd.Data = CzasSerwera.ToString("yyyy-MM-dd HH:mm:ss")
                        Dim tKomenda = JsonSerializer.Serialize(EtDrukCmd, EtDrukCmd.GetType(), JsonOptions)
                        Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
                        StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
                        LiczTCPNoop = 0

                        Dim DaneWe(512) As Byte
                        Dim tRecvDane = ""
                        Dim DaneOdebrano As Boolean = False
                        Dim OtrzymanoPozPojedyncza As Boolean = False
                        Dim OdebrIter As Integer = 0
                        ' This wait ignores Przerwij. It ends on "Success", on "Error:" or after
                        ' 400 iterations.
                        While OdebrIter < 400
                            OdbierzDaneTCP(DaneWe, tRecvDane, OtrzymanoPozPojedyncza, OdebrIter)
                            If OtrzymanoPozPojedyncza Then 'odebrano dane- może być
                                Try
                                    Dim Dane As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(tRecvDane, JsonOptions)
                                    If Dane.Response = "Product database date" Then
                                        If Dane.Data.ToString.IndexOf("Success") >= 0 Then
                                            DaneOdebrano = True
                                            Exit While
                                        ElseIf Dane.Data.ToString.IndexOf("Error:") >= 0 Then
                                            DaneOdebrano = True
                                            MessageBox.Show(Dane.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                            Przerwij = True
                                            Exit While
                                        End If
                                    End If
                                Catch ex As Exception
                                    tRecvDane = ""
                                End Try
                            End If
                        End While
                        If DaneOdebrano Then ZapDodTekst = ", data bazy danych w kolektorze zaktualizowana." Else ZapDodTekst = ", ale nie potwierdzono aktualizacji daty bazy danych w kolektorze."
                    End If
                    ' Refreshes the labels, so the summary below sees the device's new product
                    ' count.
                    StatusKolektora()
                    MessageBox.Show("Transmisja zakończona pomyślnie" & ZapDodTekst & vbNewLine & "Liczba towarów dodanych: " & IleDodanoTow & vbNewLine & "Liczba towarów zaktualizowanych: " & IleZmodyfTow, "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                ProgressBar1.Value = 0
                LblRodzajTransm.Text = ""
                ' The reader and connection may already be closed, so each close is attempted
                ' separately and any failure is ignored.
                Try
                    Czytniklocal.Close()
                Catch ex As Exception
                End Try
                Try
                    Polaczenie.Close()
                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' Any exception while querying or sending lands here. Pozamykaj below still
                ' unlocks the controls.
                MessageBox.Show("Wystąpił błąd podczas wysyłania danych z bazy do kolektora" & vbNewLine & "(" & ex.Message & ")", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        Pozamykaj()
    End Sub

    ''' <summary>
    ''' Asks the device to stream its products and rebuilds them into the table. TCP chunks are
    ''' gathered in a buffer, and each frame ending in "}}" plus the byte 3 is split off and parsed
    ''' as a response. Frames before the Start action are ignored, each later frame is one product,
    ''' and the Stop action ends the transfer. Without a stop, the loop ends after 400 empty polls 5
    ''' ms apart, which is roughly two seconds of silence. The idle counter is reset whenever data
    ''' arrives.
    ''' </summary>
    Private Sub PobierzBazeZKolektora(ByRef TabelaKopiiBazy As DataTable)
        Try
            Dim IleWierszy As Integer = 0
            Dim IleOdebrano As Integer = 0
            Try
                ' Before a device is known, the label holds "---". CInt then fails, IleWierszy
                ' stays 0 and no progress is shown.
                IleWierszy = CInt(LblIleTowarow.Text)
            Catch ex As Exception
            End Try
            If IleWierszy > 0 Then
                ProgressBar1.Maximum = IleWierszy
                ProgressBar1.Style = ProgressBarStyle.Blocks
            End If

            Dim LiczCzekaj As Integer = 0
            Dim LacznaDlugOdcinka As Integer = 0
            Dim OdebranoPoczatek As Boolean = False
            Dim PrzerwijOdbior As Boolean = False
            Dim EtDrukKomenda As New EtDrukCommand
            EtDrukKomenda.Command = "Send"
            EtDrukKomenda.Data = "ProductStream"
            Dim DaneWe(512) As Byte
            ' buffer accumulates unparsed bytes (4097 of them). buffer2 is scratch space for
            ' moving the unparsed tail to the front.
            Dim buffer(4096) As Byte
            Dim buffer2(4096) As Byte
            Dim start As Integer = 0
            Dim koniec As Integer = -1
            Dim dataLength As Integer = 0
            Dim endBytes() = New Byte(2) {125, 125, 3} '}}<ETX>

            If StrumienTCP.DataAvailable Then StrumienTCP.Read(buffer, 0, buffer.Length) 'odczyt pustego bufora (muszą być zera po przerywaniu transmisji)

            Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
            Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
            StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
            LiczTCPNoop = 0
            While LiczCzekaj < 400 And PrzerwijOdbior = False
                LacznaDlugOdcinka = 0
                While StrumienTCP.DataAvailable
                    If LiczTCPNoop > 0 Then LiczTCPNoop = 0
                    If LiczCzekaj > 0 Then LiczCzekaj = 0
                    LacznaDlugOdcinka = StrumienTCP.Read(DaneWe, 0, DaneWe.Length)
                    ' The whole 513-byte chunk array is copied, and only the bytes actually read
                    ' are counted. The leftover tail plus one chunk must therefore fit in 4097
                    ' bytes. A longer unfinished frame throws, and the outer Catch then
                    ' disconnects.
                    DaneWe.CopyTo(buffer, dataLength)
                    dataLength += LacznaDlugOdcinka

                    ' koniec is relative to start, and it is -1 when no byte 3 is buffered yet.
                    koniec = buffer.AsSpan(start, dataLength - start).IndexOf(3)

                    ' A byte 3 counts as a frame end only after offset 32 and right after "}}".
                    ' For example, with start 0 and a byte 3 at 150, bytes 148 to 150 must be "}}"
                    ' plus the byte 3, and bytes 0 to 149 are parsed.
                    While koniec > 32 AndAlso buffer.Skip(start + koniec - 2).Take(3).SequenceEqual(endBytes)
                        Try
                            Dim Odebr As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(buffer.AsSpan(start, koniec), JsonOptions)
                            If OdebranoPoczatek Then
                                ' Data holds the raw JSON of the inner object, so the stop marker
                                ' is recognised by its text prefix.
                                If Odebr.Data.ToString.StartsWith("{""Action"":""Stop""") Then
                                    PrzerwijOdbior = True
                                Else
                                    Try
                                        Dim Produkt = JsonSerializer.Deserialize(Of EtDrukProduct)(Odebr.Data.ToString, JsonOptions)
                                        ' The values follow the table's column order. A repeated
                                        ' code throws a ConstraintException, and that row is
                                        ' skipped by the Catch below.
                                        TabelaKopiiBazy.Rows.Add(Produkt.code.ToString, Produkt.name.ToString, Produkt.selling_price, Produkt.purchase_price, Produkt.stock, If(Produkt.vat_rate Is Nothing, "", Produkt.vat_rate.ToString), If(Produkt.unit Is Nothing, "", Produkt.unit.ToString), If(Produkt.group Is Nothing, "", Produkt.group.ToString), If(Produkt.manufacturer Is Nothing, "", Produkt.manufacturer.ToString),
                        If(Produkt.conversion_unit Is Nothing, "", Produkt.conversion_unit.ToString), Produkt.conversion_factor, If(Produkt.last_store_update Is Nothing, "", Produkt.last_store_update.ToString), If(Produkt.cku Is Nothing, "", Produkt.cku.ToString), If(Produkt.plu Is Nothing, "", Produkt.plu.ToString), If(Produkt.symbol Is Nothing, "", Produkt.symbol.ToString), If(Produkt.index Is Nothing, "", Produkt.index.ToString), If(Produkt.id Is Nothing, "", Produkt.id.ToString))

                                        If IleWierszy > 0 Then
                                            ' Progress is redrawn every 10 rows to keep UI updates
                                            ' cheap.
                                            If IleOdebrano Mod 10 = 0 Then
                                                ProgressBar1.Value = IleOdebrano
                                                LblRodzajTransm.Text = "Pobieranie bazy danych z kolektora " & IleOdebrano & " / " & IleWierszy
                                                Application.DoEvents()
                                            End If
                                        End If
                                        IleOdebrano += 1
                                    Catch ex As Exception

                                    End Try
                                End If
                            ElseIf Odebr.Data.ToString = "{""Action"":""Start""}" Then
                                OdebranoPoczatek = True
                            End If
                        Catch ex As Exception

                        End Try
                        ' Moves past the frame's terminating byte to look for the next frame.
                        start += koniec + 1
                        koniec = buffer.AsSpan(start, dataLength - start).IndexOf(3)
                    End While
                    ' Moves the unfinished tail to index 0 through buffer2. For example, with
                    ' dataLength 600 and start 520, 80 bytes move to the front and dataLength
                    ' becomes 80.
                    If dataLength > start Then
                        buffer.AsSpan(start, dataLength - start).ToArray.CopyTo(buffer2, 0)
                        buffer2.AsSpan(0, dataLength - start).ToArray.CopyTo(buffer, 0)
                    End If
                    dataLength -= start
                    start = 0
                End While
                Thread.Sleep(5)
                LiczCzekaj += 1
            End While
            ' Reaching 400 means no stop marker arrived. The rows already added remain in the
            ' table.
            If LiczCzekaj >= 400 Then MessageBox.Show("Kolektor przestał odpowiadać.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            ' Any stream error raises the shared disconnect flag, as the disconnect button does.
            RozlaczKolektor = True
            MessageBox.Show("Błąd komunikacji z kolektorem" & vbNewLine & "Połączenie zostało zakończone" & vbNewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the copy of the device database next to the user's application data folder, named
    ''' after the serial number. FileMode.Create replaces an older copy. The first line is the
    ''' database date as "yyyy-MM-dd HH:mm:ss", followed by one tab-separated line per row in column
    ''' order, with DBNull written as an empty field.
    ''' </summary>
    Private Sub ZapiszBazeDoPliku(ByRef TabelaKopiiBazy As DataTable, DataBazy As Date)
        Dim fs As IO.FileStream = Nothing
        Try
            fs = IO.File.Open(IO.Path.GetDirectoryName(Application.LocalUserAppDataPath) & "\Baza " & LblNumerSeryjny.Text & ".txt", IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
        Catch ex As Exception
            MessageBox.Show("Nie udało się utworzyć pliku z kopią bazy danych kolektora" & vbNewLine & ex.Message, "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        Try
            Dim LiczWierszy As Integer = 0
            Dim IleLacznie As Integer = TabelaKopiiBazy.Rows.Count
            ProgressBar1.Maximum = IleLacznie
            ProgressBar1.Style = ProgressBarStyle.Blocks

            ' This first line is the value PobierzBazeZPliku compares with the device's reported
            ' database date.
            Dim DataBajty As Byte() = Encoding.UTF8.GetBytes(DataBazy.ToString("yyyy-MM-dd HH:mm:ss") & vbNewLine)
            fs.Write(DataBajty, 0, DataBajty.Length)
            For Each wiersz As DataRow In TabelaKopiiBazy.Rows
                Dim lin As New Text.StringBuilder
                Dim Pocz As Boolean = False
                For Each item As Object In wiersz.ItemArray
                    ' A tab goes before every field except the first, so a row of 17 columns has
                    ' 16 tabs.
                    If Pocz Then lin.Append(vbTab)
                    If Pocz = False Then Pocz = True
                    If item IsNot Nothing AndAlso item.GetType.FullName <> "System.DBNull" Then
                        lin.Append(item.ToString)
                    End If
                Next
                Dim WierszBajty As Byte() = Encoding.UTF8.GetBytes(lin.ToString & vbNewLine)
                fs.Write(WierszBajty, 0, WierszBajty.Length)

                LiczWierszy += 1
                If LiczWierszy Mod 10 = 0 Then
                    ProgressBar1.Value = LiczWierszy
                    LblRodzajTransm.Text = "Zapis kopii bazy danych z kolektora na dysk " & LiczWierszy & " / " & IleLacznie
                    Application.DoEvents()
                End If
            Next
            ProgressBar1.Value = ProgressBar1.Maximum
            LblRodzajTransm.Text = "Zapis kopii bazy danych z kolektora na dysk " & IleLacznie & " / " & IleLacznie
            Application.DoEvents()
            fs.Close()
        Catch ex As Exception
            Try
                fs.Close()
            Catch ex2 As Exception
            End Try
            MessageBox.Show("Wystąpił błąd podczas zapisu pliku z kopią bazy danych kolektora" & vbNewLine & ex.Message, "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the copy file into the table, but only if its first line matches the device's database
    ''' date label. A mismatch closes the file and streams the products from the device instead. An
    ''' empty file adds no rows, so every product is then sent as new.
    ''' </summary>
    Private Sub PobierzBazeZPliku(ByRef TabelaKopiiBazy As DataTable)
        Dim fs As IO.StreamReader = Nothing
        Try
            fs = IO.File.OpenText(IO.Path.GetDirectoryName(Application.LocalUserAppDataPath) & "\Baza " & LblNumerSeryjny.Text & ".txt")
        Catch ex As Exception
            MessageBox.Show("Nie udało się otworzyć pliku z kopią bazy danych kolektora" & vbNewLine & ex.Message, "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            Dim LiczWierszy As Integer = 0

            If fs.EndOfStream = False Then
                Dim LineFirst As String = fs.ReadLine
                ' When the label is only a 10-character date, only the first 10 characters of the
                ' file's first line are compared. Otherwise the full trimmed texts must be equal.
                If LblDataBazyDanychKolekt.Text.Length = 10 And LineFirst.Trim.Length >= 10 Then    'tylko data
                    If LineFirst.Trim.Substring(0, 10) = LblDataBazyDanychKolekt.Text.Trim.Substring(0, 10) Then
                    Else
                        'data bazy się nie zgadza = różne bazy = plik stary -> odczytujemy bazę z kolektora
                        fs.Close()
                        PobierzBazeZKolektora(TabelaKopiiBazy)
                        Exit Sub
                    End If
                ElseIf LineFirst.Trim = LblDataBazyDanychKolekt.Text.Trim Then  'data z czasem
                Else
                    'data bazy się nie zgadza = różne bazy = plik stary -> odczytujemy bazę z kolektora
                    fs.Close()
                    PobierzBazeZKolektora(TabelaKopiiBazy)
                    Exit Sub
                End If
            End If

            While fs.EndOfStream = False
                ' The fields fill the columns in order, and the DataTable converts the text to the
                ' column types. A field that does not convert throws, and the Catch below reports
                ' it while keeping the rows read so far.
                Dim LineToks() = fs.ReadLine.Split(vbTab)
                TabelaKopiiBazy.Rows.Add(LineToks)

                LiczWierszy += 1
                If LiczWierszy Mod 10 = 0 Then
                    LblRodzajTransm.Text = "Odczyt kopii bazy danych kolektora z pliku " & LiczWierszy
                    Application.DoEvents()
                End If
            End While
            fs.Close()
            LblRodzajTransm.Text = "Odczyt kopii bazy danych kolektora z pliku zakończony"
            ProgressBar1.Style = ProgressBarStyle.Blocks
            ProgressBar1.Value = ProgressBar1.Maximum
            Application.DoEvents()
        Catch ex As Exception
            Try
                fs.Close()
            Catch ex2 As Exception
            End Try
            MessageBox.Show("Wystąpił błąd podczas odczytu pliku z kopią bazy danych kolektora" & vbNewLine & ex.Message, "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Common ending for a send. It clears progress and re-enables both panels.
    ''' </summary>
    Private Sub Pozamykaj()
        ProgressBar1.Value = 0
        LblRodzajTransm.Text = ""
        OdBlokujBut()
    End Sub

    Private Sub ButWyslijZmiany_Click(sender As Object, e As EventArgs) Handles ButWyslijZmiany.Click
        ' Sends only changes, with the PoziomCen filter taken from configuration.
        Wyslij(TypTransmisji.Zmiany, JakieTowary.WgKonfiguracji)
    End Sub

    Private Sub ButWyslijWszystko_Click(sender As Object, e As EventArgs) Handles ButWyslijWszystko.Click
        ' Sends every product and never filters on PoziomCen.
        Wyslij(TypTransmisji.Wszystko, JakieTowary.Wszystko)
    End Sub

    Private Sub ButWyslijAktywne_Click(sender As Object, e As EventArgs) Handles ButWyslijAktywne.Click
        ' Sends every product with PoziomCen = 0.
        Wyslij(TypTransmisji.Wszystko, JakieTowary.TylkoWysylajNaUrz)
    End Sub

    ''' <summary>
    ''' Refreshes the status first, so the confirmation shows the current product count.
    ''' </summary>
    Private Sub ButKasujBaze_Click(sender As Object, e As EventArgs) Handles ButKasujBaze.Click
        BlokujBut()
        If StatusKolektora() Then
            If MessageBox.Show("Czy na pewno chcesz skasować bazę danych towarów z pamięci kolektora?" & vbNewLine & "Liczba towarów: " & LblIleTowarow.Text, "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                KasujBaze()
            End If
        End If
        OdBlokujBut()
    End Sub

    ''' <summary>
    ''' Clears the device's products, then sets its database date to the placeholder "(brak)". After
    ''' that, a saved copy file no longer matches the device date, and the next change send will not
    ''' trust it. Both commands wait up to 400 iterations for a matching reply. An error reply from
    ''' the clear command shows the text and leaves the method before the date reset. On success the
    ''' status is refreshed.
    ''' </summary>
    Private Sub KasujBaze()
        Try
            Dim EtDrukKomenda As New EtDrukCommand
            EtDrukKomenda.Command = "Clear database"
            EtDrukKomenda.Data = "Products"
            Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
            Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
            StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
            LiczTCPNoop = 0

            Dim RecvDane = ""
            Dim DaneWe(512) As Byte
            Dim sukces As Boolean = False
            Dim DaneOdebrano As Boolean = False
            Dim OdebrIter As Integer = 0
            While OdebrIter < 400
                ' Here the flag passed to OdbierzDaneTCP serves as the signal that a complete
                ' reply arrived.
                OdbierzDaneTCP(DaneWe, RecvDane, DaneOdebrano, OdebrIter)
                If DaneOdebrano Then
                    Try
                        Dim Dane As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(RecvDane, JsonOptions)
                        If Dane.Response = "Clear database" Then
                            If Dane.Data.ToString.IndexOf("Success") >= 0 Then
                                sukces = True
                                Exit While
                            ElseIf Dane.Data.ToString.IndexOf("Error:") >= 0 Then
                                sukces = True
                                MessageBox.Show(Dane.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Przerwij = True
                                Exit Sub
                            End If
                        Else
                            RecvDane = ""
                        End If
                    Catch ex As Exception
                        RecvDane = ""
                    End Try
                End If
            End While

            If sukces = False Then
                MessageBox.Show("Utracono połączenie z kolektorem" & vbNewLine & "Kolektor nie odpowiedział na żądanie.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            RecvDane = ""

            ' The date is reset only after the device confirms the clear.
            If sukces Then 'kasowanie daty bazy danych w kolektorze
                Dim EtDrukKomenda2 As New EtDrukCommand
                EtDrukKomenda2.Command = "Product database date"
                EtDrukKomenda2.Data = "(brak)"
                Dim tKomenda2 = JsonSerializer.Serialize(EtDrukKomenda2, EtDrukKomenda2.GetType(), JsonOptions)
                Dim tKomendaBajty2 As Byte() = Encoding.UTF8.GetBytes(tKomenda2)
                StrumienTCP.Write(tKomendaBajty2, 0, tKomendaBajty2.Length)
                LiczTCPNoop = 0

                sukces = False
                DaneOdebrano = False
                OdebrIter = 0
                While OdebrIter < 400
                    OdbierzDaneTCP(DaneWe, RecvDane, DaneOdebrano, OdebrIter)
                    If DaneOdebrano Then
                        Try
                            Dim Dane As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(RecvDane, JsonOptions)
                            If Dane.Response = "Product database date" Then
                                If Dane.Data.ToString.IndexOf("Success") >= 0 Then
                                    sukces = True
                                    Exit While
                                ElseIf Dane.Data.ToString.IndexOf("Error:") >= 0 Then
                                    sukces = True
                                    MessageBox.Show(Dane.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    Przerwij = True
                                    Exit While
                                End If
                            Else
                                RecvDane = ""
                            End If
                        Catch ex As Exception
                            RecvDane = ""
                        End Try
                    End If
                End While

                ' A refresh here updates the product count to 0 and shows the new date.
                If sukces Then
                    StatusKolektora()
                Else
                    MessageBox.Show("Utracono połączenie z kolektorem" & vbNewLine & "Kolektor nie odpowiedział na żądanie.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

            End If
        Catch ex As Exception
            RozlaczKolektor = True
            MessageBox.Show("Błąd komunikacji z kolektorem" & vbNewLine & "Połączenie zostało zakończone" & vbNewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ButKasujDokumenty_Click(sender As Object, e As EventArgs) Handles ButKasujDokumenty.Click
        BlokujBut()
        If StatusKolektora() Then
            If MessageBox.Show("Czy na pewno chcesz skasować dokumenty w pamięci kolektora?" & vbNewLine & "Liczba dokumentów: " & LblIleDokumentow.Text, "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                KasujDokumenty(True)
            End If
        End If
        OdBlokujBut()
    End Sub

    ''' <summary>
    ''' Clears the stored documents on the device and waits up to 400 iterations for the "Clear
    ''' database" reply. The flag only hides the success message, and failures are always shown. An
    ''' error reply ends the method after its message.
    ''' </summary>
    Private Sub KasujDokumenty(ByVal WyswietlajKomunikaty As Boolean)
        Try
            Dim EtDrukKomenda As New EtDrukCommand
            EtDrukKomenda.Command = "Clear database"
            EtDrukKomenda.Data = "Documents"
            Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
            Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
            StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
            LiczTCPNoop = 0

            Dim RecvDane = ""
            Dim DaneWe(512) As Byte
            Dim sukces As Boolean = False
            Dim DaneOdebrano As Boolean = False
            Dim OdebrIter As Integer = 0
            While OdebrIter < 400
                OdbierzDaneTCP(DaneWe, RecvDane, DaneOdebrano, OdebrIter)
                If DaneOdebrano Then
                    Try
                        Dim Dane As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(RecvDane, JsonOptions)
                        If Dane.Response = "Clear database" Then
                            If Dane.Data.ToString.IndexOf("Success") >= 0 Then
                                sukces = True
                                Exit While
                            ElseIf Dane.Data.ToString.IndexOf("Error:") >= 0 Then
                                sukces = True
                                MessageBox.Show(Dane.Data.ToString, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Przerwij = True
                                Exit Sub
                            End If
                        Else
                            RecvDane = ""
                        End If
                    Catch ex As Exception
                        RecvDane = ""
                    End Try
                End If
            End While

            If sukces Then
                StatusKolektora()
                If WyswietlajKomunikaty Then MessageBox.Show("Kasowanie zakończone powodzeniem", "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Utracono połączenie z kolektorem" & vbNewLine & "Kolektor nie odpowiedział na żądanie.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            RozlaczKolektor = True
            MessageBox.Show("Błąd komunikacji z kolektorem" & vbNewLine & "Połączenie zostało zakończone" & vbNewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ButStatus_Click(sender As Object, e As EventArgs) Handles ButStatus.Click
        BlokujBut()
        StatusKolektora()
        OdBlokujBut()
    End Sub

    Private Sub ButWyslijEdi_Click(sender As Object, e As EventArgs) Handles ButWyslijEdi.Click
        BlokujBut()
        ' The status refresh runs before EdiObsluga is tested. Its return value is not checked.
        StatusKolektora()
        If EdiObsluga Then
            WyslijPlikiEdi()
        Else
            System.Windows.Forms.MessageBox.Show("Program w kolektorze nie obsługuje EDI" & vbNewLine & "Zaktualizuj oprogramowanie kolektora.", "Komunikacja z kolektorem", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        OdBlokujBut()
    End Sub

    Private Sub WyslijPlikiEdi()
    End Sub

    ''' <summary>
    ''' Parses a line such as "Kod{590}Ilosc{2.5}" into a code and a quantity. Splitting on "}" and
    ''' then "{" gives name/value pairs, so the two may appear in either order. Codes longer than 13
    ''' characters go to ZaDlugieKody instead of the list. A code already in the list gets its
    ''' quantity added, and its LiniaTxt is rebuilt from the new total. After the first complete
    ''' pair, the remaining fields are ignored.
    ''' </summary>
    Private Sub DodajPozycjeEdi(TrescLini As String, ByRef PozycjeEdi As ArrayList, ByRef ZaDlugieKody As System.Text.StringBuilder)
        Dim Pola() = TrescLini.Split("}")
        Dim Kod As String = ""
        Dim Ilosc As String = ""
        For Each Pole As String In Pola
            Dim NazwaIWartosc() = Pole.Split("{")
            If NazwaIWartosc(0).ToLower = "kod" Then Kod = NazwaIWartosc(1)
            If NazwaIWartosc(0).ToLower = "ilosc" Then Ilosc = NazwaIWartosc(1)
            If Kod <> "" AndAlso Ilosc <> "" Then 'dopuszczamy niezależną kolejność kodu i ilości
                If Kod.Length > 13 Then 'kody dłuższe niż 13 EAN na kolektorze nie występują i nie powinny wystąpić w pliku EDI
                    ZaDlugieKody.AppendLine(Kod & ", ilość: " & Ilosc)
                Else
                    Dim ZnalPozWTablic As Boolean = False
                    For Idx = 0 To PozycjeEdi.Count - 1
                        If CType(PozycjeEdi(Idx), PozEdi).Kod = Kod Then
                            ' With "," as the local separator, both "2.5" and "2,5" become "2,5"
                            ' and parse as 2.5.
                            CType(PozycjeEdi(Idx), PozEdi).Ilosc += CDec(Ilosc.Replace(",", SeparatorDziesietny).Replace(".", SeparatorDziesietny))
                            CType(PozycjeEdi(Idx), PozEdi).LiniaTxt = Txt(CType(PozycjeEdi(Idx), PozEdi).Kod, 13) & NumA(CType(PozycjeEdi(Idx), PozEdi).Ilosc, 8) & "B"
                            ZnalPozWTablic = True
                            Exit For
                        End If
                    Next
                    If ZnalPozWTablic = False Then
                        Dim Poz As New PozEdi
                        Poz.Kod = Kod
                        Poz.Ilosc = CDec(Ilosc.Replace(",", SeparatorDziesietny).Replace(".", SeparatorDziesietny))
                        Poz.LiniaTxt = Txt(Kod, 13) & NumA(Poz.Ilosc, 8) & "B"
                        PozycjeEdi.Add(Poz)
                    End If
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uppercasing first lets one set of capital letters match both cases. The function returns
    ''' True as soon as any of the nine Polish diacritic letters appears.
    ''' </summary>
    Private Function CzyStandardZnakowWindows(Tresc As String) As Boolean
        Tresc = Tresc.ToUpper
        If Tresc.Contains("Ą") Then Return True
        If Tresc.Contains("Ć") Then Return True
        If Tresc.Contains("Ę") Then Return True
        If Tresc.Contains("Ł") Then Return True
        If Tresc.Contains("Ń") Then Return True
        If Tresc.Contains("Ó") Then Return True
        If Tresc.Contains("Ś") Then Return True
        If Tresc.Contains("Ź") Then Return True
        If Tresc.Contains("Ż") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks that the lines are numbered "1:", "2:", "3:" and so on without gaps. From each line
    ''' it takes the first three characters after the colon as a document number. For example,
    ''' "1:007..." passes the check and adds 7. The marker line and empty lines are skipped. Any gap
    ''' or unparseable number returns False, and numbers collected before the failure stay in the
    ''' list.
    ''' </summary>
    Public Function SprawdzOdczytEDI(Tresc As String, ByRef ListaUzywNrEDI As ArrayList) As Boolean
        Dim Ok As Boolean = True
        Dim Linie = Tresc.Split(vbNewLine)
        Try
            Dim PrzyNum As Integer = 0
            Dim Separatory() As Char = {":"c}
            For Each L As String In Linie
                If L = "OK-SEND-TRA-EX3" Then 'ignorujemy
                ElseIf L = "" Then 'ignorujemy
                Else
                    Dim Pola() = L.Split(Separatory, 2)
                    PrzyNum += 1
                    If PrzyNum <> CInt(Pola(0)) Then
                        Ok = False
                        Exit For
                    End If
                    Dim NumDok As Integer = CInt(Pola(1).Substring(0, 3))
                    ListaUzywNrEDI.Add(NumDok)
                End If
            Next
        Catch ex As Exception
            Ok = False
        End Try
        Return Ok
    End Function

    ''' <summary>
    ''' Sends the Status command with the program version and takes the first reply whose Data
    ''' parses as device information. It stores that in the shared DaneKolektora and copies it to
    ''' the labels, which other methods read as the current device state. A reply that does not
    ''' parse sets DaneKolektora to Nothing, and the timer then resets the labels to "---". It
    ''' returns True only when a reply was parsed.
    ''' </summary>
    Private Function StatusKolektora() As Boolean
        Dim Ok As Boolean = False
        Try
            Dim EtDrukKomenda As New EtDrukCommand
            EtDrukKomenda.Command = "Status"
            EtDrukKomenda.Data = "EtDruk ver." & Application.ProductVersion
            Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
            Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
            StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
            LiczTCPNoop = 0

            Dim RecvDane = ""
            Dim DaneWe(512) As Byte
            Dim Sukces As Boolean = False
            Dim DaneOdebrano As Boolean = False
            Dim OdebrIter As Integer = 0

            While OdebrIter < 400
                OdbierzDaneTCP(DaneWe, RecvDane, DaneOdebrano, OdebrIter)
                If DaneOdebrano Then
                    Try
                        Dim Odpowiedz As EtDrukResponse = JsonSerializer.Deserialize(Of EtDrukResponse)(RecvDane, JsonOptions)
                        DaneKolektora = JsonSerializer.Deserialize(Of EtDrukConnectedDivice)(Odpowiedz.Data.ToString, JsonOptions)
                        AktualizujWyswietlDaneKolektora()
                        Sukces = True
                        Ok = True
                        Exit While
                    Catch ex As Exception
                        RecvDane = ""
                        DaneKolektora = Nothing
                    End Try
                End If
            End While

            If Not Sukces Then
                MessageBox.Show("Kolektor nie odpowiedział na żądanie statusu.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            RozlaczKolektor = True
            MessageBox.Show("Błąd komunikacji z kolektorem" & vbNewLine & "Połączenie zostało zakończone" & vbNewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Return Ok
    End Function

    Private Sub ButSynchronizuj_Click(sender As Object, e As EventArgs) Handles ButSynchronizuj.Click
        ' Documents are received first, without a success message, and then the changes are sent.
        Odbierz(False)
        Wyslij(TypTransmisji.Zmiany, JakieTowary.WgKonfiguracji)
    End Sub

    Private Sub ButOdbierz_Click(sender As Object, e As EventArgs) Handles ButOdbierz.Click
        Odbierz(True)
    End Sub

    ''' <summary>
    ''' Fetches the documents stored on the device, saves each one as a text file in the EDI folder,
    ''' and then clears them from the device automatically or after asking. The EDI folder is
    ''' created if needed, and the status is refreshed first to learn the document count. The whole
    ''' reply is collected as raw chunks until a chunk ends with the byte 3.
    ''' </summary>
    Private Sub Odbierz(ByVal WyswietlajKomunikaty As Boolean)
        Dim Ok As Boolean
        If IO.Directory.Exists(KatalogEdi) = False Then
            Try
                IO.Directory.CreateDirectory(KatalogEdi)
            Catch ex As Exception
                MessageBox.Show("Katalog dla plików EDI nie istnieje:" & vbNewLine & KatalogEdi & vbNewLine & "i nie można go utworzyć", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try
        End If

        If StatusKolektora() Then
            ' With no documents, only the optional message is shown and no request is sent.
            If LblIleDokumentow.Text = 0 Then
                If WyswietlajKomunikaty Then MessageBox.Show("Brak dokumentów do odczytu w pamięci kolektora.", "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else

                Try
                    Dim EtDrukKomenda As New EtDrukCommand
                    EtDrukKomenda.Command = "Send"
                    EtDrukKomenda.Data = "Documents"
                    Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
                    Dim tKomendaBajty As Byte() = Encoding.UTF8.GetBytes(tKomenda)
                    StrumienTCP.Write(tKomendaBajty, 0, tKomendaBajty.Length)
                    LiczTCPNoop = 0

                    Dim sb As New Text.StringBuilder
                    Dim DaneWe(512) As Byte
                    Dim Sukces As Boolean = False
                    Dim OdebrIter As Integer = 0
                    Dim ReadCount As Integer = 0
                    ' Each empty poll sleeps 5 ms, and 400 of them end the wait. When a chunk ends
                    ' without the terminator, Continue While polls again at once, without sleeping
                    ' or counting an iteration.
                    While OdebrIter < 400
                        ReadCount = 0
                        While StrumienTCP.DataAvailable
                            LiczTCPNoop = 0
                            ReadCount = StrumienTCP.Read(DaneWe, 0, DaneWe.Length)
                            sb.Append(Encoding.UTF8.GetString(DaneWe, 0, ReadCount))
                        End While
                        If ReadCount > 0 Then
                            ' Only the last up to 7 bytes of the final chunk are searched for byte
                            ' 3. For example, with ReadCount 4, indices 3 down to 0 are checked
                            ' and the loop then stops.
                            For Idx As Integer = 1 To 7
                                If ReadCount - Idx >= 0 Then
                                    If DaneWe(ReadCount - Idx) = 3 Then
                                        Sukces = True
                                        Exit While
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                            If Sukces = False Then Continue While
                            Exit While
                        End If
                        Thread.Sleep(5)
                        OdebrIter += 1
                    End While
                    If Sukces Then
                        Dim RecvDane As String = sb.ToString
                        ' The text is trimmed to run from the first "{" to the last "}", which
                        ' drops the framing bytes on both sides. A string that already starts with
                        ' "{" is left unchanged.
                        If RecvDane.IndexOf("{") > 0 Then RecvDane = RecvDane.Substring(RecvDane.IndexOf("{"))
                        If RecvDane.LastIndexOf("}") < RecvDane.Length - 1 Then RecvDane = RecvDane.Substring(0, RecvDane.LastIndexOf("}") + 1)
                        ' The response's Data is turned back into JSON text and parsed a second
                        ' time as the document list.
                        Dim Dok As EtDrukDocuments = JsonSerializer.Deserialize(Of EtDrukDocuments)(JsonSerializer.Deserialize(Of EtDrukResponse)(RecvDane, JsonOptions).Data.ToString, JsonOptions)
                        ' The device is cleared only when every document was written. A failed
                        ' write leaves the documents on the device so the read can be repeated.
                        Ok = PrzetworzOdczyt(Dok)
                        If Ok Then
                            BringToFront()
                            Activate()
                            LblRodzajTransm.Text = ""

                            If KasujBezPytania Then
                                LblRodzajTransm.Text = "Kasowanie danych"
                                KasujDokumenty(False)
                            Else
                                If MessageBox.Show("Dane zostały odczytane z kolektora i zapisane na dysku." & vbNewLine & "Czy usunąć te dane z pamięci kolektora?", "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                    LblRodzajTransm.Text = "Kasowanie danych"
                                    KasujDokumenty(False)
                                End If
                            End If
                            StatusKolektora()
                            LblRodzajTransm.Text = ""
                            If WyswietlajKomunikaty Then MessageBox.Show("Odczyt zakończony powodzeniem", "Informacja", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            MessageBox.Show("W odczytanych danych występują błędy. Proszę ponowić odczyt.", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Else
                        MessageBox.Show("Kolektor nie odpowiedział na żądanie statusu.", "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                Catch ex As Exception
                    RozlaczKolektor = True
                    MessageBox.Show("Błąd komunikacji z kolektorem" & vbNewLine & "Połączenie zostało zakończone" & vbNewLine & ex.Message, "Błąd", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End If
            OdBlokujBut()
            LblRodzajTransm.Text = ""
            ProgressBar1.Style = ProgressBarStyle.Blocks
        End If
    End Sub

    ''' <summary>
    ''' Builds a sample Documents response with two documents in the shape Odbierz parses, and
    ''' serialises it with the shared options.
    ''' </summary>
    Private Sub TestowyDokument()
        Dim PozycjaProdukt1 As New EtDrukDocumentItem
        PozycjaProdukt1.Code = "5900541001069"
        PozycjaProdukt1.Quantity = 6
        Dim PozycjaProdukt2 As New EtDrukDocumentItem
        PozycjaProdukt2.Code = "5901588017457"
        PozycjaProdukt2.Quantity = 10
        Dim Dokument As New EtDrukDocument
        Dokument.DocDate = "2025-02-28"
        Dokument.DocType = "PZ"
        Dokument.DocNumber = "FV/714/02/2025"
        Dokument.CustomerName = "Hurtownia Przykładowa"
        Dokument.Items.Add(PozycjaProdukt1)
        Dokument.Items.Add(PozycjaProdukt2)

        Dim PozycjaProdukt3 As New EtDrukDocumentItem
        PozycjaProdukt3.Code = "5900012000232"
        PozycjaProdukt3.Quantity = 12
        PozycjaProdukt3.Price = 4.99D
        Dim PozycjaProdukt4 As New EtDrukDocumentItem
        PozycjaProdukt4.Code = "5900229010215"
        PozycjaProdukt4.Quantity = 20
        PozycjaProdukt4.Price = 1.39D
        Dim Dokument2 As New EtDrukDocument
        Dokument2.DocDate = "2025-02-28"
        Dokument2.DocType = "Przecena"
        Dokument2.Items.Add(PozycjaProdukt3)
        Dokument2.Items.Add(PozycjaProdukt4)

        Dim EtDrukDane As New EtDrukDocuments
        EtDrukDane.Documents.Add(Dokument)
        EtDrukDane.Documents.Add(Dokument2)

        Dim EtDrukKomenda As New EtDrukResponse
        EtDrukKomenda.Response = "Documents"
        EtDrukKomenda.Data = EtDrukDane
        Dim tKomenda = JsonSerializer.Serialize(EtDrukKomenda, EtDrukKomenda.GetType(), JsonOptions)
    End Sub

    ''' <summary>
    ''' Writes each received document as a text file in KatalogEdi and returns False for an empty or
    ''' missing list. The file name comes from the document type, number, name and customer, with a
    ''' " - kopia N" suffix when the name is taken. Each item becomes a "Linia:Kod{...}Ilosc{...}"
    ''' line, and a Cena field is added when any item has a price. The file's creation time is set
    ''' to the document date when that date parses.
    ''' </summary>
    Public Function PrzetworzOdczyt(DaneEtdruk As EtDrukDocuments) As Boolean
        Dim Ok As Boolean = False
        Try
            LblRodzajTransm.Text = "Odbieranie danych - weryfikacja"
            If DaneEtdruk.Documents.Count > 0 Then Ok = True
        Catch ex As Exception
            Ok = False
        End Try
        Dim LicznikDokumentow As Integer = 0
        If Ok Then
            LblRodzajTransm.Text = "Odbieranie danych - zapis dokumentów"
            Try
                For Each Dok As EtDrukDocument In DaneEtdruk.Documents
                    LicznikDokumentow += 1
                    LblRodzajTransm.Text = "Odbieranie danych - zapis dokumentów " & LicznikDokumentow
                    Application.DoEvents()

                    Dim Sciezka As String = ""
                    Dim MaOsobneCeny As Boolean = False
                    Dim fs As IO.FileStream = Nothing
                    Dim DataDok As Date = Date.MinValue
                    Try
                        ' The date may come with or without a time. If neither format matches,
                        ' DataDok stays Date.MinValue and the creation time is left alone.
                        Date.TryParseExact(Dok.DocDate, "yyyy-MM-dd HH:mm:ss", Nothing, Globalization.DateTimeStyles.None, DataDok)
                    Catch ex As Exception
                    End Try
                    If DataDok = Date.MinValue Then
                        Try
                            Date.TryParseExact(Dok.DocDate, "yyyy-MM-dd", Nothing, Globalization.DateTimeStyles.None, DataDok)
                        Catch ex As Exception
                        End Try
                    End If

                    ' Several spellings of the same document type share one naming rule. For
                    ' example, a PZ with number "A/1", customer "X" and no tax number is saved as
                    ' "Doc_PZ A-1 (X).txt".
                    Select Case Dok.DocType
                        Case "Inwentaryzacja", "Inwent.", "Inwent"
                            If Dok.DocName Is Nothing Then Dok.DocName = "(bez nazwy)"
                            Sciezka = KatalogEdi & "Doc_Inw. " & NazPliku(Dok.DocName) & ".txt"
                            SprawdzNazwePliku(Sciezka)
                            fs = IO.File.Open(Sciezka, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                        Case "PZ", "WZ", "FA", "WZ/FA"
                            If Dok.DocNumber Is Nothing Then Dok.DocNumber = ""
                            If Dok.CustomerName Is Nothing Then Dok.CustomerName = ""
                            If Dok.CustomerNIP Is Nothing Then Dok.CustomerNIP = ""
                            Dim NazwaKlienta As String = Dok.CustomerName & Dok.CustomerNIP
                            If Dok.CustomerName <> "" And Dok.CustomerNIP <> "" Then NazwaKlienta = Dok.CustomerName & ", " & Dok.CustomerNIP
                            If NazwaKlienta <> "" Then NazwaKlienta = " (" & NazwaKlienta & ")"
                            Sciezka = KatalogEdi & "Doc_" & NazPliku(Dok.DocType) & " " & NazPliku(Dok.DocNumber & NazwaKlienta) & ".txt"
                            SprawdzNazwePliku(Sciezka)
                            fs = IO.File.Open(Sciezka, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                        Case "Własny dok.", "Własny", "Wlasny"
                            If Dok.DocName Is Nothing Then Dok.DocName = "(bez nazwy)"
                            Sciezka = KatalogEdi & "Doc_" & NazPliku(Dok.DocName) & ".txt"
                            SprawdzNazwePliku(Sciezka)
                            fs = IO.File.Open(Sciezka, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                        Case "Wydruk"
                            ' The print list always uses one fixed file name. MaOsobneCeny
                            ' suppresses lines without prices, so if no item carries a price the
                            ' file is created empty.
                            MaOsobneCeny = True
                            Sciezka = KatalogEdi & "Wydruk.txt"
                            SprawdzNazwePliku(Sciezka)
                            fs = IO.File.Open(Sciezka, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                        Case Else 'dowolny dokument
                            If Dok.DocName Is Nothing Then Dok.DocName = ""
                            If Dok.DocNumber Is Nothing Then Dok.DocNumber = ""
                            If Dok.CustomerName Is Nothing Then Dok.CustomerName = ""
                            If Dok.CustomerNIP Is Nothing Then Dok.CustomerNIP = ""
                            Dim NazwaDok As String = Dok.DocName & Dok.DocNumber
                            If Dok.DocName <> "" And Dok.DocNumber <> "" Then NazwaDok = Dok.DocName & " - " & Dok.DocNumber
                            Dim NazwaKlienta As String = Dok.CustomerName & Dok.CustomerNIP
                            If Dok.CustomerName <> "" And Dok.CustomerNIP <> "" Then NazwaKlienta = Dok.CustomerName & ", " & Dok.CustomerNIP
                            If NazwaKlienta <> "" Then NazwaKlienta = " (" & NazwaKlienta & ")"
                            Sciezka = KatalogEdi & "Doc_" & NazPliku(Dok.DocType & "") & " " & NazPliku(NazwaDok & NazwaKlienta) & ".txt"
                            SprawdzNazwePliku(Sciezka)
                            fs = IO.File.Open(Sciezka, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
                    End Select

                    ' One priced item is enough to switch the whole document to three-field lines.
                    Dim IstniejeCena As Boolean = False
                    For Each DokItem As EtDrukDocumentItem In Dok.Items
                        If DokItem.Price IsNot Nothing Then
                            IstniejeCena = True
                            Exit For
                        End If
                    Next
                    For Each DokItem As EtDrukDocumentItem In Dok.Items
                        If IstniejeCena Then
                            ' Quantities and prices are written with "." as the decimal mark,
                            ' whatever the current culture.
                            Dim LiniaBajty As Byte() = Encoding.Default.GetBytes("Linia:Kod{" & DokItem.Code & "}Ilosc{" & DokItem.Quantity.ToString.Replace(",", ".") & "}Cena{" & DokItem.Price.ToString.Replace(",", ".") & "}" & vbNewLine)
                            fs.Write(LiniaBajty, 0, LiniaBajty.Length)
                        Else
                            If Not MaOsobneCeny Then
                                Dim LiniaBajty As Byte() = Encoding.Default.GetBytes("Linia:Kod{" & DokItem.Code & "}Ilosc{" & DokItem.Quantity.ToString.Replace(",", ".") & "}" & vbNewLine)
                                fs.Write(LiniaBajty, 0, LiniaBajty.Length)
                            End If
                        End If
                    Next
                    fs.Close()
                    If DataDok <> Date.MinValue Then IO.File.SetCreationTime(Sciezka, DataDok) 'data utworzenia pliku = data dokumentu
                Next
            Catch ex As Exception
                Ok = False
                MessageBox.Show("Wystąpił błąd podczas zapisu dokumentów na dysku", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        Return Ok
    End Function

    ''' <summary>
    ''' Replaces characters that Windows does not allow in file names. For example, "FV/12/2"
    ''' becomes "FV-12-2" and "a:b" becomes "a;b".
    ''' </summary>
    Public Function NazPliku(Nazwa As String) As String
        Return Nazwa.Replace("\", "_").Replace("/", "-").Replace(":", ";").Replace("*", "#").Replace("?", "_").Replace("""", "'").Replace("<", "{").Replace(">", "}")
    End Function

    ''' <summary>
    ''' Leaves a free name unchanged. Otherwise it picks the smallest free number. For example, if
    ''' "Doc_X.txt" and "Doc_X - kopia 1.txt" both exist, it returns "Doc_X - kopia 2.txt".
    ''' </summary>
    Private Sub SprawdzNazwePliku(ByRef NazwaPliku As String)
        If IO.File.Exists(NazwaPliku) Then
            Dim Numer As Integer = 1
            Dim Rozszerzenie As String = IO.Path.GetExtension(NazwaPliku)
            Dim NazwaBezRozszerzenia As String = IO.Path.GetFileNameWithoutExtension(NazwaPliku)
            Dim Katalog As String = IO.Path.GetDirectoryName(NazwaPliku)
            Dim NowaNazwa As String = Katalog & "\" & NazwaBezRozszerzenia & " - kopia " & Numer & Rozszerzenie
            While IO.File.Exists(NowaNazwa)
                Numer += 1
                NowaNazwa = Katalog & "\" & NazwaBezRozszerzenia & " - kopia " & Numer & Rozszerzenie
            End While
            NazwaPliku = NowaNazwa
        End If
    End Sub

    Private Sub MenuPokazUkryjOkno_Click(sender As Object, e As EventArgs) Handles MenuPokazUkryjOkno.Click
        PokazUkryjApp()
    End Sub

    Private Sub MenuKonfiguracja_Click(sender As Object, e As EventArgs) Handles MenuKonfiguracja.Click
        Dim Konfig As New FormKonfig
        Konfig.Show()
    End Sub

    Private Sub MenuZamknijAplikacje_Click(sender As Object, e As EventArgs) Handles MenuZamknijAplikacje.Click
        ' The default button is No. Any answer other than No closes the application.
        If System.Windows.Forms.MessageBox.Show("Zamknięcie aplikacji wyłączy możliwość połączenia się kolektora EtDruk Android." & vbNewLine & "Czy na pewno chcesz zamknąć program?", "Uwaga", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.No Then
            ZamknijApp()
        End If
    End Sub

    ''' <summary>
    ''' The order matters. Przerwij stops any running send, and ZamknijAplikacje lets FormClosing
    ''' allow the close instead of hiding the window. The listener, timer and tray icon are stopped
    ''' before Close.
    ''' </summary>
    Private Sub ZamknijApp()
        Przerwij = True
        ZamknijAplikacje = True
        SerwerTCP?.Stop()
        TimerSprwTle.Stop()
        IkonaTray.Icon = Nothing
        IkonaTray.Visible = False   ' Mono leaves an icon that a tray shows, and then the process never ends
        Close()
    End Sub

    Private Sub FormWeWy_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing the window normally only hides it to the tray. Only a Windows shutdown, or a
        ' close started through ZamknijApp, actually closes it.
        If e.CloseReason = CloseReason.WindowsShutDown Then
            ZamknijApp()
        ElseIf ZamknijAplikacje = False Then
            PokazUkryjApp()
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The menu item's text serves as the visibility state. Hiding saves the window position first,
    ''' then minimises the window and removes it from the taskbar.
    ''' </summary>
    Private Sub PokazUkryjApp()
        If MenuPokazUkryjOkno.Text = "Ukryj okno" Then
            MenuPokazUkryjOkno.Text = "Pokaż okno"
            ZapiszTylkoPoz(Me)
            WindowState = FormWindowState.Minimized
            ShowInTaskbar = False
        Else
            MenuPokazUkryjOkno.Text = "Ukryj okno"
            WindowState = FormWindowState.Normal
            ShowInTaskbar = True
        End If
    End Sub

    Private Sub IkonaTray_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles IkonaTray.MouseDoubleClick
        PokazUkryjApp()
    End Sub

    Private Sub ButWysun_Click(sender As Object, e As EventArgs) Handles ButWysun.Click
        If ButWysun.Text = "<" Then
            PanelWysuwany.BackColor = Color.Silver
            ButWysun.Text = ">"
            ' The panel slides by its width minus the button's right edge. For example, with width
            ' 300, button left 10 and button width 20, it moves 270 pixels.
            PanelWysuwany.Left -= PanelWysuwany.Width - ButWysun.Left - ButWysun.Width
        Else
            PanelWysuwany.BackColor = Color.White
            ButWysun.Text = "<"
            PanelWysuwany.Left += PanelWysuwany.Width - ButWysun.Left - ButWysun.Width
        End If
    End Sub

    Private Sub TimerSprwTle_Tick(sender As Object, e As EventArgs) Handles TimerSprwTle.Tick
        If PrzeladujSerwer Then
        End If
        ' LblWersjaProgramu showing "---" marks "no device shown yet". A non-Nothing DaneKolektora
        ' while the label still reads "---" is treated as a new connection: the labels are filled,
        ' the panels enabled, an optional automatic receive-and-send runs, and the user is
        ' notified once. When DaneKolektora becomes Nothing, the labels return to "---" and the
        ' panels are disabled again.
        If Not DaneKolektora Is Nothing Then
            If LblWersjaProgramu.Text = "---" Then
                AktualizujWyswietlDaneKolektora()
                ButRozlaczKolektor.Visible = True
                PanelPrzyciski.Enabled = True
                PanelWew.Enabled = True
                If OdczytParam("Konfiguracja", "Synchronizuj automatycznie przy połączeniu", "Nie") = "Tak" Then
                    Odbierz(False)
                    Wyslij(TypTransmisji.Zmiany, JakieTowary.WgKonfiguracji)
                End If

                Dim NazwaLubNumer As String = "Numer: " & DaneKolektora.SerialNumber
                ' The device is shown by its friendly name when it has one, and otherwise by its
                ' serial number.
                If Not DaneKolektora.FriendlyName Is Nothing AndAlso DaneKolektora.FriendlyName.ToString <> "" Then NazwaLubNumer = "Nazwa: " & DaneKolektora.FriendlyName
                ' With the window option on, a hidden window is brought back. A visible window
                ' gets only the balloon tip.
                If OdczytParam("Konfiguracja", "Pokaż okno komunikacji", "Tak") = "Tak" Then
                    If MenuPokazUkryjOkno.Text = "Ukryj okno" Then
                        IkonaTray.ShowBalloonTip(5, "Kolektor Połączony", NazwaLubNumer & vbNewLine & "Baza: " & DaneKolektora.DataBaseDate, ToolTipIcon.Info)
                    Else 'jeśli tryb minimalizowany, to wyskakuje okno
                        PokazUkryjApp()
                    End If
                Else
                    IkonaTray.ShowBalloonTip(5, "Kolektor Połączony", NazwaLubNumer & vbNewLine & "Baza: " & DaneKolektora.DataBaseDate, ToolTipIcon.Info)
                End If
            End If
        Else
            If LblWersjaProgramu.Text <> "---" Then
                LblNazwaKolektora.Text = "---"
                LblNumerSeryjny.Text = "---"
                LblWersjaProgramu.Text = "---"
                LblDataBazyDanychKolekt.Text = "---"
                LblIleTowarow.Text = "---"
                LblIleDokumentow.Text = "---"
                ButRozlaczKolektor.Visible = False
                PanelPrzyciski.Enabled = False
                PanelWew.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The labels double as the current device state. Other methods read the product and document
    ''' counts, the serial number for the copy file name, and the database date for checking that
    ''' file.
    ''' </summary>
    Private Sub AktualizujWyswietlDaneKolektora()
        LblNazwaKolektora.Text = DaneKolektora.FriendlyName
        LblNumerSeryjny.Text = DaneKolektora.SerialNumber
        LblWersjaProgramu.Text = DaneKolektora.AppVersion
        LblDataBazyDanychKolekt.Text = DaneKolektora.DataBaseDate
        LblIleTowarow.Text = DaneKolektora.ProductsCount
        LblIleDokumentow.Text = DaneKolektora.DocumentsCount
    End Sub

    Private Sub ButRozlaczKolektor_Click(sender As Object, e As EventArgs) Handles ButRozlaczKolektor.Click
        ' Only sets the shared flag and does not touch the connection directly.
        RozlaczKolektor = True
    End Sub

    ''' <summary>
    ''' The text is returned unchanged, so names and units reach the device exactly as the database
    ''' returns them.
    ''' </summary>
    Private Function Maz2Win(Tresc As String) As String
        Return Tresc
    End Function

    Private Sub PicturePelrimex_Click(sender As Object, e As EventArgs) Handles PicturePelrimex.Click
        Process.Start("https://producent.example/etdruk-mobilny-system-wydruku-etykiet/")
    End Sub
End Class
