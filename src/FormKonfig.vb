' Lets the user pick a database connection, sign-in mode and transfer options, and stores them as
' named settings through OdczytParam and ZapiszParam. On load, the subkeys of a registry key are
' listed as connections and every control is filled from saved values. Choosing a connection reads
' the server, database and ODBC driver from the ODBC registry keys into the shared fields.
' CheckListaIMagazyny and TestTow both build their connection strings from those fields, so they
' can only reach a server after a selection has filled them. Saving writes every control back,
' stops SerwerTCP and makes OknoGlowne reload the configuration.
Imports Microsoft.Win32
Imports System.Data.Odbc
Imports System.Net
Imports System.Net.Sockets

Public Class FormKonfig
    ''' <summary>
    ''' Database and server names are first taken from saved settings at load, then replaced by the
    ''' values of the chosen DSN; both go into every connection string.
    ''' </summary>
    Dim BazaSQL As String
    Dim SerwerSQL As String
    Dim DSN As String
    ''' <summary>
    ''' ODBC driver name, set only by ComboPolaczeniePCM_SelectedIndexChanged, which uses "SQL
    ''' Server" when none is found.
    ''' </summary>
    Dim Driver As String

    Dim NazwaAplOld As String = "EtDruk - PC-Market"
    Dim NazwaApl As String = "EtDruk Android - PC-Market"

    ''' <summary>
    ''' The first Try decides whether the connection-dependent controls stay enabled, the second
    ''' restores saved settings, and the group and warehouse lists are loaded last.
    ''' </summary>
    Private Sub FormKonfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim KluczBaz As RegistryKey
            ' Opened read-only; each subkey name is offered as one selectable connection.
            KluczBaz = Registry.LocalMachine.OpenSubKey("SOFTWARE\\INSOFT\\PCMWin\\Bazy", False)
            ' With no key, every database-related group and button is disabled, but the saved
            ' settings below are still loaded into the controls.
            If KluczBaz Is Nothing Then
                MessageBox.Show("Brak baz PC-Market-a", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Me.GroupDB.Enabled = False
                Me.GroupCom.Enabled = False
                Me.GroupDomyslnyRodzajTransm.Enabled = False
                Me.GroupKodyDod.Enabled = False
                Me.GroupSync.Enabled = False
                Me.ButTest.Enabled = False
                Me.ButTestCom.Enabled = False
                Me.CheckedListaGrup.Enabled = False
                Me.GroupNazwaNiestandard.Enabled = False
            Else
                Me.ComboPolaczeniePCM.Items.Clear()
                Me.ComboPolaczeniePCM.Items.AddRange(KluczBaz.GetSubKeyNames())
            End If
        Catch ex As Exception
            MessageBox.Show("Błąd przy sprawdzaniu baz PC-Market-a", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.GroupDB.Enabled = False
            Me.GroupCom.Enabled = False
            Me.GroupDomyslnyRodzajTransm.Enabled = False
            Me.GroupKodyDod.Enabled = False
            Me.GroupSync.Enabled = False
            Me.ButTest.Enabled = False
            Me.ButTestCom.Enabled = False
            Me.CheckedListaGrup.Enabled = False
            Me.GroupNazwaNiestandard.Enabled = False
        End Try
        Try
            ' Any Auth value other than "UserPass", including a missing one, means integrated
            ' security, so the user and password fields are disabled.
            If OdczytParam("Konfiguracja", "Auth", "") = "UserPass" Then
                RadioUserPass.Checked = True
                RadioTrust.Checked = False
            Else
                RadioUserPass.Checked = False
                RadioTrust.Checked = True
                LabelUser.Enabled = False
                TextUser.Enabled = False
                LabelPass.Enabled = False
                TextPass.Enabled = False
            End If
            SerwerSQL = OdczytParam("Konfiguracja", "Serwer", "")
            BazaSQL = OdczytParam("Konfiguracja", "Baza", "")
            DSN = OdczytParam("Konfiguracja", "PolaczeniePCM", "")


            ' When the saved name matches a listed item, assigning Text selects it, and the
            ' selection handler then resolves server, database and driver.
            ComboPolaczeniePCM.Text = OdczytParam("Konfiguracja", "PolaczeniePCM", "")
            TextUser.Text = OdczytParam("Konfiguracja", "User", "sa")

            Me.ComboAdresIP.Items.Clear()
            Me.ComboAdresIP.Items.Add("(wszystkie adresy lokalne)")
            ' The list starts with the placeholder for all addresses, followed by every address of
            ' the local host; the placeholder is stored as 0.0.0.0.
            Dim ListaIP() As System.Net.IPAddress = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
            For I As Integer = 0 To ListaIP.GetUpperBound(0)
                Me.ComboAdresIP.Items.Add(ListaIP(I).ToString)
            Next

            Me.ComboAdresIP.Text = OdczytParam("Konfiguracja", "Adres IP", "0.0.0.0")
            Me.TextPortTCP.Text = OdczytParam("Konfiguracja", "Port TCP", "4040")
            If Me.ComboAdresIP.Text = "0.0.0.0" Then Me.ComboAdresIP.Text = "(wszystkie adresy lokalne)"

            ' Flags are stored as "Tak" or "Nie"; any other stored text reads as unchecked.
            Me.CheckUruchomZminimalizowane.Checked = OdczytParam("Konfiguracja", "Uruchom zminimalizowane", "Nie") = "Tak"
            Me.CheckSyncAuto.Checked = OdczytParam("Konfiguracja", "Synchronizuj automatycznie przy połączeniu", "Nie") = "Tak"
            Me.CheckSyncPokazOkno.Checked = OdczytParam("Konfiguracja", "Pokaż okno komunikacji", "Tak") = "Tak"

            ' A missing or unknown method (default "nic") selects the third option, so one radio
            ' is always checked.
            If OdczytParam("Konfiguracja", "Metoda synchronizacji", "nic") = "wszystkie zmiany" Then
                RadioSyncWszystZmiany.Checked = True
            ElseIf OdczytParam("Konfiguracja", "Metoda synchronizacji", "nic") = "wszystkie zmiany poza stanem magazynu" Then
                RadioSyncZmianyPozaStanem.Checked = True
            Else
                RadioSyncZmianyIstotneEtyk.Checked = True
            End If

            If OdczytParam("Konfiguracja", "Domyślny rodzaj transmisji", "Wszystkie towary") = "Wszystkie towary" Then
                RadioCalaBaza.Checked = True
                RadioTylkoAktywne.Checked = False
            Else
                RadioCalaBaza.Checked = False
                RadioTylkoAktywne.Checked = True
            End If
            CheckKodyDod.Checked = OdczytParam("Konfiguracja", "Kody dodatkowe", "Tak") = "Tak"
            CheckKasujBezPytania.Checked = OdczytParam("Konfiguracja", "Kasuj bez pytania", "Tak") = "Tak"
            CheckKodyKrotkie.Checked = OdczytParam("Konfiguracja", "Kody krótkie", "Nie") = "Tak"
            CheckKodyWazone.Checked = OdczytParam("Konfiguracja", "Kody ważone", "Nie") = "Tak"
            CheckUsuniete.Checked = OdczytParam("Konfiguracja", "Wyślij także usunięte", "Nie") = "Tak"
            ' Both radios read the same key, so a stored value other than "Tak" or "Nie" leaves
            ' both unchecked.
            RadioTowWszyst.Checked = OdczytParam("Konfiguracja", "Tow z wybranych grup", "Nie") = "Nie"
            RadioTowZGrup.Checked = OdczytParam("Konfiguracja", "Tow z wybranych grup", "Nie") = "Tak"
            CheckUzyjNazwyNiestandard.Checked = OdczytParam("Konfiguracja", "Użyj niestandardowej nazwy towaru", "Nie") = "Tak"
            Me.ComboPoleNazwyNiestandard.Text = OdczytParam("Konfiguracja", "Pole niestandardowej nazwy towaru", "Opis1")
            ' A stored empty value also falls back to Opis1, not only a missing one.
            If Me.ComboPoleNazwyNiestandard.Text = "" Then Me.ComboPoleNazwyNiestandard.Text = "Opis1"
            ' Matching ignores case and any unknown value means retail price; e.g. a stored "cena
            ' hurtowa" is shown and later saved as "Cena hurtowa".
            If OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena hurtowa" Then
                Me.ComboPoleCenaSprzedazy.Text = "Cena hurtowa"
            ElseIf OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena dodatkowa" Then
                Me.ComboPoleCenaSprzedazy.Text = "Cena dodatkowa"
            ElseIf OdczytParam("Konfiguracja", "Cena sprzedaży", "").ToLower = "cena nocna" Then
                Me.ComboPoleCenaSprzedazy.Text = "Cena nocna"
            Else
                Me.ComboPoleCenaSprzedazy.Text = "Cena detaliczna"
            End If

            Dim Szyfruj As New Szyfrowanie()
            ' Has its own Try, so a password that cannot be decrypted only blanks the password box
            ' and leaves the other restored settings in place.
            Try
                TextPass.Text = Szyfruj.Decrypt(OdczytParam("Konfiguracja", "Pass", ""))
            Catch ex As Exception
                TextPass.Text = ""
            End Try

            Me.TextKatalogZPlikamiEDI.Text = OdczytParam("Konfiguracja", "Katalog EDI", "")

        Catch ex As Exception
            ' Any failure while restoring settings applies defaults: trusted sign-in, automatic
            ' sync with the window shown, all products, extra codes and deletion without asking;
            ' it also re-enables controls the first block may have disabled.
            RadioUserPass.Checked = False
            RadioTrust.Checked = True
            LabelUser.Enabled = False
            TextUser.Enabled = False
            LabelPass.Enabled = False
            TextPass.Enabled = False
            Me.CheckSyncPokazOkno.Checked = True
            Me.CheckSyncAuto.Checked = True

            GroupDB.Enabled = True
            GroupCom.Enabled = True
            GroupDomyslnyRodzajTransm.Enabled = True
            GroupKodyDod.Enabled = True
            ButTest.Enabled = True
            ButTestCom.Enabled = True


            TextUser.Text = "sa"

            RadioCalaBaza.Checked = True
            RadioTylkoAktywne.Checked = False
            CheckKodyDod.Checked = True
            CheckKasujBezPytania.Checked = True
            MessageBox.Show("Bład przy ładowawaniu konfiguracji" & vbCrLf & "Załadowana konfiguracja domyślna", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Runs whatever happened above, using whichever server and database values are set by now.
        CheckListaIMagazyny()
    End Sub

    ''' <summary>
    ''' Fills the group checklist and warehouse combo from the database. Both lists are emptied
    ''' first, so a failure leaves only the placeholder, and every exception is swallowed; the Leave
    ''' and radio handlers detect this by the item counts and call it again.
    ''' </summary>
    Private Sub CheckListaIMagazyny()
        Try
            Me.CheckedListaGrup.Items.Clear()
            Me.ComboMagazyn.Items.Clear()
            Me.ComboMagazyn.Items.Add("<<Wybierz>>")
            Me.ComboMagazyn.Text = "<<Wybierz>>"
            ' Groups can only be ticked when filtering by groups is selected.
            Me.CheckedListaGrup.Enabled = Me.RadioTowZGrup.Checked

            Dim SQLConn As New System.Data.Odbc.OdbcConnection()
            ' The 5-second connect and 10-second command timeouts limit how long the form blocks
            ' on an unreachable server.
            SQLConn.ConnectionTimeout = 5
            If Me.RadioUserPass.Checked Then
                SQLConn.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Uid=" & Me.TextUser.Text & ";Pwd=" & Me.TextPass.Text & ";"
            Else
                SQLConn.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Trusted_Connection=yes;"
            End If
            SQLConn.Open()
            Dim SQLCmd As New OdbcCommand
            SQLCmd.CommandTimeout = 10
            SQLCmd.Connection = SQLConn
            SQLCmd.CommandText = "SELECT AsId, Nazwa FROM Asort"
            Dim SQLRead As OdbcDataReader
            SQLRead = SQLCmd.ExecuteReader
            Dim NazwaGrupy As String
            While SQLRead.Read
                ' Appending a space before Trim turns a DBNull into an empty string and removes
                ' padding, e.g. "Napoje   " becomes "Napoje".
                NazwaGrupy = (Trim(SQLRead("Nazwa") & " "))
                ' The tick comes from the "Asortymenty" section keyed by the group name, with
                ' "True"/"False" converted by CType; a missing entry is unticked.
                Me.CheckedListaGrup.Items.Add(NazwaGrupy, CType(OdczytParam("Asortymenty", NazwaGrupy, "False"), Boolean))
            End While
            SQLRead.Close()

            SQLCmd.CommandText = "SELECT Nazwa FROM Magazyn"
            SQLRead = SQLCmd.ExecuteReader
            Dim NazwaMagazynu As String
            While SQLRead.Read
                NazwaMagazynu = (Trim(SQLRead("Nazwa") & " "))
                Me.ComboMagazyn.Items.Add(NazwaMagazynu)
            End While
            SQLRead.Close()
            Try
                ' IndexOf gives -1 for a saved warehouse that is not listed, and Math.Max turns
                ' that into 0, the placeholder item.
                Me.ComboMagazyn.SelectedIndex = Math.Max(0, Me.ComboMagazyn.Items.IndexOf(OdczytParam("Konfiguracja", "Magazyn", "")))
            Catch ex As Exception
                Me.ComboMagazyn.Text = "<<Wybierz>>"
            End Try
            SQLConn.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Nothing is written until both checks pass: a warehouse must be chosen and the EDI folder
    ''' must not be blank.
    ''' </summary>
    Private Sub ButZapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButZapisz.Click
        Try
            If ComboMagazyn.Text = "<<Wybierz>>" Then
                MessageBox.Show("Wybierz Magazyn", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            If TextKatalogZPlikamiEDI.Text.Trim = "" Then
                MessageBox.Show("Wskaż domyśłny folder dla plików EDI", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ZapiszParam("Konfiguracja", "Serwer", SerwerSQL)
            ZapiszParam("Konfiguracja", "Baza", BazaSQL)
            ZapiszParam("Konfiguracja", "Driver", Driver)
            ZapiszParam("Konfiguracja", "PolaczeniePCM", ComboPolaczeniePCM.Text.Trim)
            ZapiszParam("Konfiguracja", "User", TextUser.Text.Trim)

            If Me.ComboAdresIP.Text = "(wszystkie adresy lokalne)" Then Me.ComboAdresIP.Text = "0.0.0.0"
            ZapiszParam("Konfiguracja", "Adres IP", Me.ComboAdresIP.Text)
            ZapiszParam("Konfiguracja", "Port TCP", Me.TextPortTCP.Text)

            ZapiszParam("Konfiguracja", "Uruchom zminimalizowane", IIf(CheckUruchomZminimalizowane.Checked, "Tak", "Nie"))
            ZapiszParam("Konfiguracja", "Synchronizuj automatycznie przy połączeniu", IIf(CheckSyncAuto.Checked, "Tak", "Nie"))
            ZapiszParam("Konfiguracja", "Pokaż okno komunikacji", IIf(CheckSyncPokazOkno.Checked, "Tak", "Nie"))
            ' Only one of the three radios is checked, so exactly one method value is written.
            If RadioSyncWszystZmiany.Checked Then ZapiszParam("Konfiguracja", "Metoda synchronizacji", "wszystkie zmiany")
            If RadioSyncZmianyPozaStanem.Checked Then ZapiszParam("Konfiguracja", "Metoda synchronizacji", "wszystkie zmiany poza stanem magazynu")
            If RadioSyncZmianyIstotneEtyk.Checked Then ZapiszParam("Konfiguracja", "Metoda synchronizacji", "zmiany istotne dla wydruku etykiety")

            Dim Szyfruj As New Szyfrowanie()
            ' The password is stored only in encrypted form; the load handler decrypts it.
            ZapiszParam("Konfiguracja", "Pass", Szyfruj.Encrypt(Me.TextPass.Text))

            If RadioCalaBaza.Checked Then ZapiszParam("Konfiguracja", "Domyślny rodzaj transmisji", "Wszystkie towary") Else ZapiszParam("Konfiguracja", "Domyślny rodzaj transmisji", "Tylko aktywne")
            If CheckKodyDod.Checked Then ZapiszParam("Konfiguracja", "Kody dodatkowe", "Tak") Else ZapiszParam("Konfiguracja", "Kody dodatkowe", "Nie")
            If CheckKasujBezPytania.Checked Then ZapiszParam("Konfiguracja", "Kasuj bez pytania", "Tak") Else ZapiszParam("Konfiguracja", "Kasuj bez pytania", "Nie")
            If CheckKodyKrotkie.Checked Then ZapiszParam("Konfiguracja", "Kody krótkie", "Tak") Else ZapiszParam("Konfiguracja", "Kody krótkie", "Nie")
            If CheckKodyWazone.Checked Then ZapiszParam("Konfiguracja", "Kody ważone", "Tak") Else ZapiszParam("Konfiguracja", "Kody ważone", "Nie")
            If Me.CheckUsuniete.Checked Then ZapiszParam("Konfiguracja", "Wyślij także usunięte", "Tak") Else ZapiszParam("Konfiguracja", "Wyślij także usunięte", "Nie")
            If RadioTowZGrup.Checked Then ZapiszParam("Konfiguracja", "Tow z wybranych grup", "Tak") Else ZapiszParam("Konfiguracja", "Tow z wybranych grup", "Nie")
            If RadioUserPass.Checked Then ZapiszParam("Konfiguracja", "Auth", "UserPass") Else ZapiszParam("Konfiguracja", "Auth", "Trust")

            ' Every listed group is first written as "False" and the ticked ones are then
            ' overwritten with "True", so a group unticked since the last save is cleared. Entries
            ' for groups no longer in the database are not touched.
            Dim Grupa As Object
            For Each Grupa In CheckedListaGrup.Items
                ZapiszParam("Asortymenty", CType(Grupa, String), "False")
            Next
            For Each Grupa In CheckedListaGrup.CheckedItems
                ZapiszParam("Asortymenty", CType(Grupa, String), "True")
            Next
            ZapiszParam("Konfiguracja", "Magazyn", ComboMagazyn.Text)
            ZapiszParam("Konfiguracja", "Użyj niestandardowej nazwy towaru", IIf(CheckUzyjNazwyNiestandard.Checked, "Tak", "Nie"))
            ZapiszParam("Konfiguracja", "Pole niestandardowej nazwy towaru", ComboPoleNazwyNiestandard.Text)
            ZapiszParam("Konfiguracja", "Cena sprzedaży", ComboPoleCenaSprzedazy.Text)
            ZapiszParam("Konfiguracja", "Katalog EDI", TextKatalogZPlikamiEDI.Text.Trim)
            ' The null-conditional call skips the stop when SerwerTCP is Nothing; the main window
            ' reloads only after all settings are written.
            SerwerTCP?.Stop()
            OknoGlowne.WczytajKonfiguracje()
            Me.Close()
        Catch ex As Exception
            MessageBox.Show("Wystąpił błąd przy zapisie konfiguracji" & vbCrLf & "(" & ex.Message & ")", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ButAnuluj_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButAnuluj.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles both radios, since either change toggles the credential fields. The lists are
    ''' reloaded only if they look unloaded (only the placeholder, or no groups).
    ''' </summary>
    Private Sub RadioUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioTrust.CheckedChanged, RadioUserPass.CheckedChanged
        LabelUser.Enabled = RadioUserPass.Checked
        TextUser.Enabled = RadioUserPass.Checked
        LabelPass.Enabled = RadioUserPass.Checked
        TextPass.Enabled = RadioUserPass.Checked
        If ComboMagazyn.Items.Count <= 1 Or CheckedListaGrup.Items.Count = 0 Then CheckListaIMagazyny()
    End Sub

    ''' <summary>
    ''' Counts the products that the current options would send, using the same filters the options
    ''' describe, and returns 0 after a message when no warehouse is chosen. Errors go to the
    ''' caller, ButTest_Click, which reports them.
    ''' </summary>
    Private Function TestTow() As Integer
        Dim WynikZwrot As Integer = 0
        Try
            Dim SQLConn As New System.Data.Odbc.OdbcConnection()
            SQLConn.ConnectionTimeout = 5
            If Me.RadioUserPass.Checked Then
                SQLConn.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Uid=" & Me.TextUser.Text & ";Pwd=" & Me.TextPass.Text & ";"
            Else
                SQLConn.ConnectionString = "Driver={" & Driver & "};Server=" & SerwerSQL & ";Database=" & BazaSQL & ";Trusted_Connection=yes;"
            End If
            SQLConn.Open()
            If Me.ComboMagazyn.Text = "<<Wybierz>>" Then
                MessageBox.Show("Wybierz Magazyn", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Information)
                SQLConn.Close()
                Exit Function
            End If

            Dim SQLCmd As New OdbcCommand
            SQLCmd.CommandTimeout = 10
            SQLCmd.Connection = SQLConn
            ' A failure of this statement is ignored and the count still runs.
            SQLCmd.CommandText = "SET DATEFORMAT 'ymd'"
            Try
                SQLCmd.ExecuteNonQuery()
            Catch ex As Exception
            End Try

            Dim MojSQL As String
            MojSQL = "SELECT  COUNT(*) AS Ile"
            MojSQL &= "  FROM"
            ' With extra codes, the source is the products unioned with one row per extra code.
            ' That row's price is picked by the code's PoziomCen (1 retail, 2 wholesale, 3 night,
            ' 4 additional, else 0). A product with two distinct extra codes therefore counts as
            ' three rows, and UNION drops rows that are fully identical.
            If Me.CheckKodyDod.Checked Then
                MojSQL &= "  ("
                MojSQL &= "    SELECT    TowId, AsId, CAST(Kod AS varchar) AS Kod, Nazwa, CenaDet, Stawka, CenaEw, JMId, CAST(CKU AS varchar) AS CKU, PoziomCen, IleWCalosci, Zmiana, Aktywny, Producent" & vbCrLf
                MojSQL &= "        FROM      Towar AS T1" & vbCrLf
                MojSQL &= "    UNION" & vbCrLf
                MojSQL &= "    SELECT    T2.TowId, T2.AsId, CAST(KD2.Kod AS varchar) AS Kod, T2.Nazwa, " & vbCrLf
                MojSQL &= "              CASE WHEN KD2.PoziomCen = 1 THEN T2.CenaDet WHEN KD2.PoziomCen = 2 THEN T2.CenaHurt WHEN KD2.PoziomCen = 3 THEN T2.CenaNoc WHEN KD2.PoziomCen = 4 THEN T2.CenaDod ELSE 0 END AS CenaDet, " & vbCrLf
                MojSQL &= "              T2.Stawka, T2.CenaEw, T2.JMId, CAST(T2.CKU AS varchar) AS CKU, T2.PoziomCen, T2.IleWCalosci, T2.Zmiana, T2.Aktywny, T2.Producent" & vbCrLf
                MojSQL &= "        FROM         Towar AS T2" & vbCrLf
                MojSQL &= "        INNER JOIN   KodDod AS KD2" & vbCrLf
                MojSQL &= "        ON T2.TowId = KD2.TowId" & vbCrLf
                MojSQL &= "   )"
            Else
                MojSQL &= "   Towar"
            End If
            MojSQL &= "   AS T"
            MojSQL &= "   INNER JOIN JM ON T.JMId = JM.JMId"
            MojSQL &= "   INNER JOIN Istw ON T.TowId = Istw.TowId"
            ' Quotes in the warehouse name are doubled, e.g. O'Brien becomes 'O''Brien'. The
            ' parenthesis opened here closes just before the command is run, so every optional AND
            ' stays inside it.
            MojSQL &= " WHERE (Istw.MagId IN ( SELECT MagId FROM Magazyn WHERE Nazwa = '" & Me.ComboMagazyn.Text.Replace("'", "''") & "' ) "
            If Not CheckUsuniete.Checked Then
                MojSQL &= " AND T.Aktywny = 1 " & vbCrLf
            End If
            If Not CheckKodyKrotkie.Checked Then
                ' Codes shorter than 8 characters are excluded unless short codes are allowed.
                MojSQL &= " AND LEN(T.Kod)>=8 "
            End If
            If Not CheckKodyWazone.Checked Then
                ' Rows whose code has '?' as its 13th character are excluded unless weighted codes
                ' are allowed.
                MojSQL &= " AND SUBSTRING(Kod,13,1) <> '?' "
            End If
            If Me.RadioTylkoAktywne.Checked Then
                ' "Only active" restricts the count to rows with PoziomCen = 0.
                MojSQL &= " AND T.PoziomCen = 0 "
            End If
            ' The checked group names are joined with OR inside one subquery, with quotes doubled.
            ' If no group is checked, the group filter is skipped entirely.
            If Me.RadioTowZGrup.Checked And Me.CheckedListaGrup.CheckedItems.Count > 0 Then
                Dim Grupa As Object
                ' The first name uses " Nazwa = " and later ones use " OR Nazwa = "; groups A and
                ' B give "SELECT AsId FROM Asort WHERE  Nazwa = 'A' OR Nazwa = 'B' ".
                Dim Lacznik As String = " Nazwa = "
                MojSQL &= " AND T.AsId IN ( SELECT AsId FROM Asort WHERE "
                For Each Grupa In CheckedListaGrup.CheckedItems
                    MojSQL &= Lacznik & "'" & Grupa.ToString.Replace("'", "''") & "'"
                    Lacznik = " OR Nazwa = "
                Next
                MojSQL &= " ) "
            End If
            MojSQL &= " ) "
            SQLCmd.CommandText = MojSQL
            ' ExecuteScalar returns an Object that is converted to Integer on assignment.
            WynikZwrot = SQLCmd.ExecuteScalar()
            SQLConn.Close()

        Catch ex As Exception
            Throw ex
        End Try
        Return WynikZwrot
    End Function

    ''' <summary>
    ''' Reports the count, or the error text with the login-failure phrase translated.
    ''' </summary>
    Private Sub ButTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButTest.Click
        Try
            Dim MojaIlosc As Integer = TestTow()
            MessageBox.Show("Test wykonany pomyślnie." & vbCrLf & vbCrLf & "Ilość towarów: " & MojaIlosc, "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Wystąpił błąd podczas połączenia z bazą danych" & vbCrLf & "(" & ex.Message.Replace("Login failed for user", "Błąd logowania dla użytkownika") & ")", "Uwaga", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the chosen DSN, looking under the machine key first and the current user second. It
    ''' reads its Database and Server values, and takes the driver name from the "ODBC Data Sources"
    ''' value named after the DSN. If the DSN exists in neither place, Exit Sub skips the driver
    ''' fallback and the list reload, so the previous server and database stay.
    ''' </summary>
    Private Sub ComboPolaczeniePCM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboPolaczeniePCM.SelectedIndexChanged

        Try
            Try
                ' Cleared so that a driver from an earlier selection is not carried over.
                Driver = ""
                Dim KluczDSN As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ODBC\\ODBC.INI\\" & ComboPolaczeniePCM.Text, False)
                If KluczDSN Is Nothing Then
                    Dim KluczDSNUzytkownika As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\ODBC\\ODBC.INI\\" & ComboPolaczeniePCM.Text, False)
                    If KluczDSNUzytkownika Is Nothing Then
                        MessageBox.Show("Brak ODBC PC-Market-a dla bazy " & ComboPolaczeniePCM.Text)
                        Exit Sub
                    Else
                        BazaSQL = CType(KluczDSNUzytkownika.GetValue("Database"), String)
                        SerwerSQL = CType(KluczDSNUzytkownika.GetValue("Server"), String)
                        Try
                            Dim KluczZrodelUzytkownika As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\ODBC\\ODBC.INI\\ODBC Data Sources", False)
                            If Not (KluczZrodelUzytkownika Is Nothing) Then
                                Driver = CType(KluczZrodelUzytkownika.GetValue(ComboPolaczeniePCM.Text), String)
                            End If
                            KluczZrodelUzytkownika.Close()
                        Catch ex As Exception
                        End Try

                    End If
                    KluczDSNUzytkownika.Close()

                Else
                    BazaSQL = CType(KluczDSN.GetValue("Database"), String)
                    SerwerSQL = CType(KluczDSN.GetValue("Server"), String)
                    Try
                        Dim KluczZrodel As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\ODBC\\ODBC.INI\\ODBC Data Sources", False)
                        If Not (KluczZrodel Is Nothing) Then
                            Driver = CType(KluczZrodel.GetValue(ComboPolaczeniePCM.Text), String)
                        End If
                        KluczZrodel.Close()
                    Catch ex As Exception
                    End Try
                End If
                If KluczDSN IsNot Nothing Then KluczDSN.Close()

            Catch ex As Exception
                MessageBox.Show("Błąd przy sprawdzaniu baz PC-Market-a")
            End Try
            ' Covers both a missing data-sources entry and a failed lookup.
            If Driver = "" Then Driver = "SQL Server"
        Catch ex As Exception
            MessageBox.Show("Błąd przy sprawdzaniu baz PC-Market-a")
        End Try
        ' Reloads groups and warehouses from the newly resolved server and database.
        CheckListaIMagazyny()
    End Sub

    ''' <summary>
    ''' Shared by both radios, so the checklist follows the group-filter choice either way.
    ''' </summary>
    Private Sub RadioTow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioTowWszyst.CheckedChanged, RadioTowZGrup.CheckedChanged
        Me.CheckedListaGrup.Enabled = Me.RadioTowZGrup.Checked
    End Sub

    ''' <summary>
    ''' After the credentials are edited, it tries loading the lists again if an earlier load left
    ''' them empty, e.g. after a wrong password.
    ''' </summary>
    Private Sub TextUserIPass_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextUser.Leave, TextPass.Leave
        If Me.ComboMagazyn.Items.Count <= 1 Or Me.CheckedListaGrup.Items.Count = 0 Then CheckListaIMagazyny()
    End Sub

    Private Sub ButTestCom_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButTestCom.Click
    End Sub

    ''' <summary>
    ''' Cancelling the dialog leaves the current folder text unchanged.
    ''' </summary>
    Private Sub ButWskazKatPlikowEDI_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButWskazKatPlikowEDI.Click
        Dim MojeFD As New FolderBrowserDialog
        MojeFD.ShowNewFolderButton = True
        MojeFD.Description = "Wskaż folder z plikami EDI"
        If MojeFD.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Me.TextKatalogZPlikamiEDI.Text = MojeFD.SelectedPath
        End If
    End Sub

End Class
