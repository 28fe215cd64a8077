<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormKonfig
    Inherits System.Windows.Forms.Form

    'Form przesłania dispose, aby wyczyścić listę składników.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wymagane dla projektanta formularzy systemu Windows
    Private components As System.ComponentModel.IContainer

    'UWAGA: następująca procedura jest wymagana przez Projektanta formularzy systemu Windows
    'Możesz to modyfikować za pomocą Projektanta formularzy systemu Windows. 
    'Nie należy modyfikować za pomocą edytora kodu.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormKonfig))
        Me.ButAnuluj = New System.Windows.Forms.Button()
        Me.ButZapisz = New System.Windows.Forms.Button()
        Me.TextUser = New System.Windows.Forms.TextBox()
        Me.ComboPolaczeniePCM = New System.Windows.Forms.ComboBox()
        Me.GroupDB = New System.Windows.Forms.GroupBox()
        Me.GroupAutoryzacja = New System.Windows.Forms.GroupBox()
        Me.LabelUser = New System.Windows.Forms.Label()
        Me.LabelPass = New System.Windows.Forms.Label()
        Me.TextPass = New System.Windows.Forms.TextBox()
        Me.RadioTrust = New System.Windows.Forms.RadioButton()
        Me.RadioUserPass = New System.Windows.Forms.RadioButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupDomyslnyRodzajTransm = New System.Windows.Forms.GroupBox()
        Me.CheckKasujBezPytania = New System.Windows.Forms.CheckBox()
        Me.RadioTylkoAktywne = New System.Windows.Forms.RadioButton()
        Me.RadioCalaBaza = New System.Windows.Forms.RadioButton()
        Me.CheckUsuniete = New System.Windows.Forms.CheckBox()
        Me.ButTest = New System.Windows.Forms.Button()
        Me.GroupKodyDod = New System.Windows.Forms.GroupBox()
        Me.ComboMagazyn = New System.Windows.Forms.ComboBox()
        Me.RadioTowZGrup = New System.Windows.Forms.RadioButton()
        Me.RadioTowWszyst = New System.Windows.Forms.RadioButton()
        Me.CheckKodyWazone = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.CheckKodyDod = New System.Windows.Forms.CheckBox()
        Me.CheckKodyKrotkie = New System.Windows.Forms.CheckBox()
        Me.PanelGrupy = New System.Windows.Forms.Panel()
        Me.CheckedListaGrup = New System.Windows.Forms.CheckedListBox()
        Me.PanelGora = New System.Windows.Forms.Panel()
        Me.GroupSync = New System.Windows.Forms.GroupBox()
        Me.CheckSyncAuto = New System.Windows.Forms.CheckBox()
        Me.CheckSyncPokazOkno = New System.Windows.Forms.CheckBox()
        Me.GroupKatalogPlikowEdi = New System.Windows.Forms.GroupBox()
        Me.ButWskazKatPlikowEDI = New System.Windows.Forms.Button()
        Me.TextKatalogZPlikamiEDI = New System.Windows.Forms.TextBox()
        Me.GroupMetodaSynchr = New System.Windows.Forms.GroupBox()
        Me.RadioSyncZmianyIstotneEtyk = New System.Windows.Forms.RadioButton()
        Me.RadioSyncZmianyPozaStanem = New System.Windows.Forms.RadioButton()
        Me.RadioSyncWszystZmiany = New System.Windows.Forms.RadioButton()
        Me.GroupNazwaNiestandard = New System.Windows.Forms.GroupBox()
        Me.ComboPoleCenaSprzedazy = New System.Windows.Forms.ComboBox()
        Me.ComboPoleNazwyNiestandard = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.CheckUzyjNazwyNiestandard = New System.Windows.Forms.CheckBox()
        Me.GroupCom = New System.Windows.Forms.GroupBox()
        Me.TextPortTCP = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboAdresIP = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PanelDol = New System.Windows.Forms.Panel()
        Me.ButTestCom = New System.Windows.Forms.Button()
        Me.CheckUruchomZminimalizowane = New System.Windows.Forms.CheckBox()
        Me.GroupDB.SuspendLayout()
        Me.GroupAutoryzacja.SuspendLayout()
        Me.GroupDomyslnyRodzajTransm.SuspendLayout()
        Me.GroupKodyDod.SuspendLayout()
        Me.PanelGrupy.SuspendLayout()
        Me.PanelGora.SuspendLayout()
        Me.GroupSync.SuspendLayout()
        Me.GroupKatalogPlikowEdi.SuspendLayout()
        Me.GroupMetodaSynchr.SuspendLayout()
        Me.GroupNazwaNiestandard.SuspendLayout()
        Me.GroupCom.SuspendLayout()
        Me.PanelDol.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButAnuluj
        '
        Me.ButAnuluj.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButAnuluj.Location = New System.Drawing.Point(781, 8)
        Me.ButAnuluj.Name = "ButAnuluj"
        Me.ButAnuluj.Size = New System.Drawing.Size(75, 23)
        Me.ButAnuluj.TabIndex = 3
        Me.ButAnuluj.Text = "Anuluj"
        '
        'ButZapisz
        '
        Me.ButZapisz.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButZapisz.Location = New System.Drawing.Point(693, 8)
        Me.ButZapisz.Name = "ButZapisz"
        Me.ButZapisz.Size = New System.Drawing.Size(75, 23)
        Me.ButZapisz.TabIndex = 2
        Me.ButZapisz.Text = "Zapisz"
        '
        'TextUser
        '
        Me.TextUser.Location = New System.Drawing.Point(89, 38)
        Me.TextUser.Name = "TextUser"
        Me.TextUser.Size = New System.Drawing.Size(155, 20)
        Me.TextUser.TabIndex = 3
        '
        'ComboPolaczeniePCM
        '
        Me.ComboPolaczeniePCM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPolaczeniePCM.Location = New System.Drawing.Point(144, 17)
        Me.ComboPolaczeniePCM.Name = "ComboPolaczeniePCM"
        Me.ComboPolaczeniePCM.Size = New System.Drawing.Size(329, 21)
        Me.ComboPolaczeniePCM.TabIndex = 1
        '
        'GroupDB
        '
        Me.GroupDB.Controls.Add(Me.GroupAutoryzacja)
        Me.GroupDB.Controls.Add(Me.Label3)
        Me.GroupDB.Controls.Add(Me.ComboPolaczeniePCM)
        Me.GroupDB.Location = New System.Drawing.Point(3, 70)
        Me.GroupDB.Name = "GroupDB"
        Me.GroupDB.Size = New System.Drawing.Size(494, 114)
        Me.GroupDB.TabIndex = 5
        Me.GroupDB.TabStop = False
        Me.GroupDB.Text = "&Lokalizacja bazy danych:"
        '
        'GroupAutoryzacja
        '
        Me.GroupAutoryzacja.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupAutoryzacja.Controls.Add(Me.LabelUser)
        Me.GroupAutoryzacja.Controls.Add(Me.LabelPass)
        Me.GroupAutoryzacja.Controls.Add(Me.TextPass)
        Me.GroupAutoryzacja.Controls.Add(Me.TextUser)
        Me.GroupAutoryzacja.Controls.Add(Me.RadioTrust)
        Me.GroupAutoryzacja.Controls.Add(Me.RadioUserPass)
        Me.GroupAutoryzacja.Location = New System.Drawing.Point(7, 39)
        Me.GroupAutoryzacja.Name = "GroupAutoryzacja"
        Me.GroupAutoryzacja.Size = New System.Drawing.Size(483, 69)
        Me.GroupAutoryzacja.TabIndex = 2
        Me.GroupAutoryzacja.TabStop = False
        Me.GroupAutoryzacja.Text = "Autoryzacja"
        '
        'LabelUser
        '
        Me.LabelUser.AutoSize = True
        Me.LabelUser.Location = New System.Drawing.Point(21, 41)
        Me.LabelUser.Name = "LabelUser"
        Me.LabelUser.Size = New System.Drawing.Size(62, 13)
        Me.LabelUser.TabIndex = 2
        Me.LabelUser.Text = "Użytkownik"
        '
        'LabelPass
        '
        Me.LabelPass.AutoSize = True
        Me.LabelPass.Location = New System.Drawing.Point(268, 41)
        Me.LabelPass.Name = "LabelPass"
        Me.LabelPass.Size = New System.Drawing.Size(36, 13)
        Me.LabelPass.TabIndex = 4
        Me.LabelPass.Text = "Hasło"
        '
        'TextPass
        '
        Me.TextPass.Location = New System.Drawing.Point(310, 38)
        Me.TextPass.Name = "TextPass"
        Me.TextPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextPass.Size = New System.Drawing.Size(155, 20)
        Me.TextPass.TabIndex = 5
        '
        'RadioTrust
        '
        Me.RadioTrust.Location = New System.Drawing.Point(179, 14)
        Me.RadioTrust.Name = "RadioTrust"
        Me.RadioTrust.Size = New System.Drawing.Size(266, 24)
        Me.RadioTrust.TabIndex = 1
        Me.RadioTrust.Text = "Windows (połączenie zaufane) - Native Client"
        '
        'RadioUserPass
        '
        Me.RadioUserPass.Location = New System.Drawing.Point(24, 14)
        Me.RadioUserPass.Name = "RadioUserPass"
        Me.RadioUserPass.Size = New System.Drawing.Size(128, 24)
        Me.RadioUserPass.TabIndex = 0
        Me.RadioUserPass.Text = "Użytkownik i Hasło"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(13, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(103, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "&Nazwa bazy danych"
        '
        'GroupDomyslnyRodzajTransm
        '
        Me.GroupDomyslnyRodzajTransm.Controls.Add(Me.CheckKasujBezPytania)
        Me.GroupDomyslnyRodzajTransm.Controls.Add(Me.RadioTylkoAktywne)
        Me.GroupDomyslnyRodzajTransm.Controls.Add(Me.RadioCalaBaza)
        Me.GroupDomyslnyRodzajTransm.Controls.Add(Me.CheckUsuniete)
        Me.GroupDomyslnyRodzajTransm.Location = New System.Drawing.Point(3, 348)
        Me.GroupDomyslnyRodzajTransm.Name = "GroupDomyslnyRodzajTransm"
        Me.GroupDomyslnyRodzajTransm.Size = New System.Drawing.Size(494, 65)
        Me.GroupDomyslnyRodzajTransm.TabIndex = 7
        Me.GroupDomyslnyRodzajTransm.TabStop = False
        Me.GroupDomyslnyRodzajTransm.Text = "Domyślny rodzaj transmisji"
        '
        'CheckKasujBezPytania
        '
        Me.CheckKasujBezPytania.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckKasujBezPytania.AutoSize = True
        Me.CheckKasujBezPytania.Location = New System.Drawing.Point(252, 18)
        Me.CheckKasujBezPytania.Name = "CheckKasujBezPytania"
        Me.CheckKasujBezPytania.Size = New System.Drawing.Size(216, 17)
        Me.CheckKasujBezPytania.TabIndex = 2
        Me.CheckKasujBezPytania.Text = "Kasuj odczytane dokumenty bez pytania"
        Me.CheckKasujBezPytania.UseVisualStyleBackColor = True
        '
        'RadioTylkoAktywne
        '
        Me.RadioTylkoAktywne.AutoSize = True
        Me.RadioTylkoAktywne.Location = New System.Drawing.Point(12, 40)
        Me.RadioTylkoAktywne.Name = "RadioTylkoAktywne"
        Me.RadioTylkoAktywne.Size = New System.Drawing.Size(276, 17)
        Me.RadioTylkoAktywne.TabIndex = 1
        Me.RadioTylkoAktywne.Text = "tylko towary ze znacznikiem ""Wysyłaj na urządzenia"""
        '
        'RadioCalaBaza
        '
        Me.RadioCalaBaza.AutoSize = True
        Me.RadioCalaBaza.Location = New System.Drawing.Point(12, 18)
        Me.RadioCalaBaza.Name = "RadioCalaBaza"
        Me.RadioCalaBaza.Size = New System.Drawing.Size(122, 17)
        Me.RadioCalaBaza.TabIndex = 0
        Me.RadioCalaBaza.Text = "całą bazę towarową"
        '
        'CheckUsuniete
        '
        Me.CheckUsuniete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckUsuniete.AutoSize = True
        Me.CheckUsuniete.Location = New System.Drawing.Point(373, 40)
        Me.CheckUsuniete.Name = "CheckUsuniete"
        Me.CheckUsuniete.Size = New System.Drawing.Size(95, 17)
        Me.CheckUsuniete.TabIndex = 4
        Me.CheckUsuniete.Text = "także usunięte"
        Me.CheckUsuniete.UseVisualStyleBackColor = True
        '
        'ButTest
        '
        Me.ButTest.Location = New System.Drawing.Point(19, 8)
        Me.ButTest.Name = "ButTest"
        Me.ButTest.Size = New System.Drawing.Size(179, 23)
        Me.ButTest.TabIndex = 0
        Me.ButTest.Text = "Test połączenia z bazą danych"
        '
        'GroupKodyDod
        '
        Me.GroupKodyDod.Controls.Add(Me.ComboMagazyn)
        Me.GroupKodyDod.Controls.Add(Me.RadioTowZGrup)
        Me.GroupKodyDod.Controls.Add(Me.RadioTowWszyst)
        Me.GroupKodyDod.Controls.Add(Me.CheckKodyWazone)
        Me.GroupKodyDod.Controls.Add(Me.Label6)
        Me.GroupKodyDod.Controls.Add(Me.CheckKodyDod)
        Me.GroupKodyDod.Controls.Add(Me.CheckKodyKrotkie)
        Me.GroupKodyDod.Location = New System.Drawing.Point(3, 419)
        Me.GroupKodyDod.Name = "GroupKodyDod"
        Me.GroupKodyDod.Size = New System.Drawing.Size(494, 58)
        Me.GroupKodyDod.TabIndex = 8
        Me.GroupKodyDod.TabStop = False
        Me.GroupKodyDod.Text = "Wysyłaj kody"
        '
        'ComboMagazyn
        '
        Me.ComboMagazyn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboMagazyn.Location = New System.Drawing.Point(63, 23)
        Me.ComboMagazyn.Name = "ComboMagazyn"
        Me.ComboMagazyn.Size = New System.Drawing.Size(169, 21)
        Me.ComboMagazyn.TabIndex = 1
        '
        'RadioTowZGrup
        '
        Me.RadioTowZGrup.AutoSize = True
        Me.RadioTowZGrup.Location = New System.Drawing.Point(373, 35)
        Me.RadioTowZGrup.Name = "RadioTowZGrup"
        Me.RadioTowZGrup.Size = New System.Drawing.Size(108, 17)
        Me.RadioTowZGrup.TabIndex = 6
        Me.RadioTowZGrup.TabStop = True
        Me.RadioTowZGrup.Text = "z wybranych grup"
        Me.RadioTowZGrup.UseVisualStyleBackColor = True
        '
        'RadioTowWszyst
        '
        Me.RadioTowWszyst.AutoSize = True
        Me.RadioTowWszyst.Location = New System.Drawing.Point(249, 35)
        Me.RadioTowWszyst.Name = "RadioTowWszyst"
        Me.RadioTowWszyst.Size = New System.Drawing.Size(108, 17)
        Me.RadioTowWszyst.TabIndex = 5
        Me.RadioTowWszyst.TabStop = True
        Me.RadioTowWszyst.Text = "z wszystkich grup"
        Me.RadioTowWszyst.UseVisualStyleBackColor = True
        '
        'CheckKodyWazone
        '
        Me.CheckKodyWazone.AutoSize = True
        Me.CheckKodyWazone.Location = New System.Drawing.Point(410, 12)
        Me.CheckKodyWazone.Name = "CheckKodyWazone"
        Me.CheckKodyWazone.Size = New System.Drawing.Size(63, 17)
        Me.CheckKodyWazone.TabIndex = 4
        Me.CheckKodyWazone.Text = "ważone"
        Me.CheckKodyWazone.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(7, 26)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(99, 16)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Magazyn"
        '
        'CheckKodyDod
        '
        Me.CheckKodyDod.AutoSize = True
        Me.CheckKodyDod.Location = New System.Drawing.Point(319, 12)
        Me.CheckKodyDod.Name = "CheckKodyDod"
        Me.CheckKodyDod.Size = New System.Drawing.Size(79, 17)
        Me.CheckKodyDod.TabIndex = 3
        Me.CheckKodyDod.Text = "dodatkowe"
        Me.CheckKodyDod.UseVisualStyleBackColor = True
        '
        'CheckKodyKrotkie
        '
        Me.CheckKodyKrotkie.AutoSize = True
        Me.CheckKodyKrotkie.Location = New System.Drawing.Point(249, 12)
        Me.CheckKodyKrotkie.Name = "CheckKodyKrotkie"
        Me.CheckKodyKrotkie.Size = New System.Drawing.Size(58, 17)
        Me.CheckKodyKrotkie.TabIndex = 2
        Me.CheckKodyKrotkie.Text = "krótkie"
        Me.CheckKodyKrotkie.UseVisualStyleBackColor = True
        '
        'PanelGrupy
        '
        Me.PanelGrupy.Controls.Add(Me.CheckedListaGrup)
        Me.PanelGrupy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelGrupy.Location = New System.Drawing.Point(518, 8)
        Me.PanelGrupy.Name = "PanelGrupy"
        Me.PanelGrupy.Padding = New System.Windows.Forms.Padding(8)
        Me.PanelGrupy.Size = New System.Drawing.Size(365, 580)
        Me.PanelGrupy.TabIndex = 2
        '
        'CheckedListaGrup
        '
        Me.CheckedListaGrup.CheckOnClick = True
        Me.CheckedListaGrup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckedListaGrup.FormattingEnabled = True
        Me.CheckedListaGrup.HorizontalScrollbar = True
        Me.CheckedListaGrup.Location = New System.Drawing.Point(8, 8)
        Me.CheckedListaGrup.MultiColumn = True
        Me.CheckedListaGrup.Name = "CheckedListaGrup"
        Me.CheckedListaGrup.Size = New System.Drawing.Size(349, 564)
        Me.CheckedListaGrup.Sorted = True
        Me.CheckedListaGrup.TabIndex = 0
        '
        'PanelGora
        '
        Me.PanelGora.AutoScroll = True
        Me.PanelGora.Controls.Add(Me.GroupSync)
        Me.PanelGora.Controls.Add(Me.GroupKatalogPlikowEdi)
        Me.PanelGora.Controls.Add(Me.GroupMetodaSynchr)
        Me.PanelGora.Controls.Add(Me.GroupNazwaNiestandard)
        Me.PanelGora.Controls.Add(Me.GroupKodyDod)
        Me.PanelGora.Controls.Add(Me.GroupCom)
        Me.PanelGora.Controls.Add(Me.GroupDB)
        Me.PanelGora.Controls.Add(Me.GroupDomyslnyRodzajTransm)
        Me.PanelGora.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelGora.Location = New System.Drawing.Point(8, 8)
        Me.PanelGora.Name = "PanelGora"
        Me.PanelGora.Size = New System.Drawing.Size(510, 580)
        Me.PanelGora.TabIndex = 0
        '
        'GroupSync
        '
        Me.GroupSync.Controls.Add(Me.CheckUruchomZminimalizowane)
        Me.GroupSync.Controls.Add(Me.CheckSyncAuto)
        Me.GroupSync.Controls.Add(Me.CheckSyncPokazOkno)
        Me.GroupSync.Location = New System.Drawing.Point(276, 255)
        Me.GroupSync.Name = "GroupSync"
        Me.GroupSync.Size = New System.Drawing.Size(221, 87)
        Me.GroupSync.TabIndex = 11
        Me.GroupSync.TabStop = False
        '
        'CheckSyncAuto
        '
        Me.CheckSyncAuto.AutoSize = True
        Me.CheckSyncAuto.Location = New System.Drawing.Point(15, 32)
        Me.CheckSyncAuto.Name = "CheckSyncAuto"
        Me.CheckSyncAuto.Size = New System.Drawing.Size(157, 30)
        Me.CheckSyncAuto.TabIndex = 10
        Me.CheckSyncAuto.Text = "Synchronizuj automatycznie" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "przy połączeniu"
        Me.CheckSyncAuto.UseVisualStyleBackColor = True
        '
        'CheckSyncPokazOkno
        '
        Me.CheckSyncPokazOkno.AutoSize = True
        Me.CheckSyncPokazOkno.Checked = True
        Me.CheckSyncPokazOkno.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CheckSyncPokazOkno.Location = New System.Drawing.Point(15, 64)
        Me.CheckSyncPokazOkno.Name = "CheckSyncPokazOkno"
        Me.CheckSyncPokazOkno.Size = New System.Drawing.Size(142, 17)
        Me.CheckSyncPokazOkno.TabIndex = 10
        Me.CheckSyncPokazOkno.Text = "Pokaż okno komunikacji"
        Me.CheckSyncPokazOkno.UseVisualStyleBackColor = True
        '
        'GroupKatalogPlikowEdi
        '
        Me.GroupKatalogPlikowEdi.Controls.Add(Me.ButWskazKatPlikowEDI)
        Me.GroupKatalogPlikowEdi.Controls.Add(Me.TextKatalogZPlikamiEDI)
        Me.GroupKatalogPlikowEdi.Location = New System.Drawing.Point(3, 8)
        Me.GroupKatalogPlikowEdi.Name = "GroupKatalogPlikowEdi"
        Me.GroupKatalogPlikowEdi.Size = New System.Drawing.Size(494, 56)
        Me.GroupKatalogPlikowEdi.TabIndex = 4
        Me.GroupKatalogPlikowEdi.TabStop = False
        Me.GroupKatalogPlikowEdi.Text = "Domyślny folder z plikami EDI"
        '
        'ButWskazKatPlikowEDI
        '
        Me.ButWskazKatPlikowEDI.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButWskazKatPlikowEDI.BackColor = System.Drawing.Color.White
        Me.ButWskazKatPlikowEDI.Image = CType(resources.GetObject("ButWskazKatPlikowEDI.Image"), System.Drawing.Image)
        Me.ButWskazKatPlikowEDI.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ButWskazKatPlikowEDI.Location = New System.Drawing.Point(403, 11)
        Me.ButWskazKatPlikowEDI.Name = "ButWskazKatPlikowEDI"
        Me.ButWskazKatPlikowEDI.Size = New System.Drawing.Size(80, 40)
        Me.ButWskazKatPlikowEDI.TabIndex = 1
        Me.ButWskazKatPlikowEDI.Text = "Wskaż"
        Me.ButWskazKatPlikowEDI.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ButWskazKatPlikowEDI.UseVisualStyleBackColor = False
        '
        'TextKatalogZPlikamiEDI
        '
        Me.TextKatalogZPlikamiEDI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextKatalogZPlikamiEDI.Location = New System.Drawing.Point(19, 20)
        Me.TextKatalogZPlikamiEDI.Name = "TextKatalogZPlikamiEDI"
        Me.TextKatalogZPlikamiEDI.Size = New System.Drawing.Size(373, 20)
        Me.TextKatalogZPlikamiEDI.TabIndex = 0
        '
        'GroupMetodaSynchr
        '
        Me.GroupMetodaSynchr.Controls.Add(Me.RadioSyncZmianyIstotneEtyk)
        Me.GroupMetodaSynchr.Controls.Add(Me.RadioSyncZmianyPozaStanem)
        Me.GroupMetodaSynchr.Controls.Add(Me.RadioSyncWszystZmiany)
        Me.GroupMetodaSynchr.Enabled = False
        Me.GroupMetodaSynchr.Location = New System.Drawing.Point(3, 255)
        Me.GroupMetodaSynchr.Name = "GroupMetodaSynchr"
        Me.GroupMetodaSynchr.Size = New System.Drawing.Size(260, 87)
        Me.GroupMetodaSynchr.TabIndex = 3
        Me.GroupMetodaSynchr.TabStop = False
        Me.GroupMetodaSynchr.Text = "Metoda synchronizacji (wysyłania zmian)"
        '
        'RadioSyncZmianyIstotneEtyk
        '
        Me.RadioSyncZmianyIstotneEtyk.AutoSize = True
        Me.RadioSyncZmianyIstotneEtyk.Checked = True
        Me.RadioSyncZmianyIstotneEtyk.Location = New System.Drawing.Point(15, 61)
        Me.RadioSyncZmianyIstotneEtyk.Name = "RadioSyncZmianyIstotneEtyk"
        Me.RadioSyncZmianyIstotneEtyk.Size = New System.Drawing.Size(190, 17)
        Me.RadioSyncZmianyIstotneEtyk.TabIndex = 2
        Me.RadioSyncZmianyIstotneEtyk.TabStop = True
        Me.RadioSyncZmianyIstotneEtyk.Text = "zmiany istotne dla wydruku etykiety"
        Me.RadioSyncZmianyIstotneEtyk.UseVisualStyleBackColor = True
        '
        'RadioSyncZmianyPozaStanem
        '
        Me.RadioSyncZmianyPozaStanem.AutoSize = True
        Me.RadioSyncZmianyPozaStanem.Location = New System.Drawing.Point(15, 40)
        Me.RadioSyncZmianyPozaStanem.Name = "RadioSyncZmianyPozaStanem"
        Me.RadioSyncZmianyPozaStanem.Size = New System.Drawing.Size(219, 17)
        Me.RadioSyncZmianyPozaStanem.TabIndex = 1
        Me.RadioSyncZmianyPozaStanem.Text = "wszystkie zmiany poza stanem magazynu"
        Me.RadioSyncZmianyPozaStanem.UseVisualStyleBackColor = True
        '
        'RadioSyncWszystZmiany
        '
        Me.RadioSyncWszystZmiany.AutoSize = True
        Me.RadioSyncWszystZmiany.Location = New System.Drawing.Point(15, 19)
        Me.RadioSyncWszystZmiany.Name = "RadioSyncWszystZmiany"
        Me.RadioSyncWszystZmiany.Size = New System.Drawing.Size(105, 17)
        Me.RadioSyncWszystZmiany.TabIndex = 0
        Me.RadioSyncWszystZmiany.Text = "wszystkie zmiany"
        Me.RadioSyncWszystZmiany.UseVisualStyleBackColor = True
        '
        'GroupNazwaNiestandard
        '
        Me.GroupNazwaNiestandard.Controls.Add(Me.ComboPoleCenaSprzedazy)
        Me.GroupNazwaNiestandard.Controls.Add(Me.ComboPoleNazwyNiestandard)
        Me.GroupNazwaNiestandard.Controls.Add(Me.Label8)
        Me.GroupNazwaNiestandard.Controls.Add(Me.Label7)
        Me.GroupNazwaNiestandard.Controls.Add(Me.CheckUzyjNazwyNiestandard)
        Me.GroupNazwaNiestandard.Location = New System.Drawing.Point(3, 483)
        Me.GroupNazwaNiestandard.Name = "GroupNazwaNiestandard"
        Me.GroupNazwaNiestandard.Size = New System.Drawing.Size(494, 80)
        Me.GroupNazwaNiestandard.TabIndex = 9
        Me.GroupNazwaNiestandard.TabStop = False
        Me.GroupNazwaNiestandard.Text = "Niestandardowe nazwy towarów oraz poziomy cenowe"
        '
        'ComboPoleCenaSprzedazy
        '
        Me.ComboPoleCenaSprzedazy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPoleCenaSprzedazy.FormattingEnabled = True
        Me.ComboPoleCenaSprzedazy.Items.AddRange(New Object() {"Cena detaliczna", "Cena hurtowa", "Cena dodatkowa", "Cena nocna"})
        Me.ComboPoleCenaSprzedazy.Location = New System.Drawing.Point(241, 50)
        Me.ComboPoleCenaSprzedazy.Name = "ComboPoleCenaSprzedazy"
        Me.ComboPoleCenaSprzedazy.Size = New System.Drawing.Size(178, 21)
        Me.ComboPoleCenaSprzedazy.TabIndex = 1
        '
        'ComboPoleNazwyNiestandard
        '
        Me.ComboPoleNazwyNiestandard.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboPoleNazwyNiestandard.FormattingEnabled = True
        Me.ComboPoleNazwyNiestandard.Items.AddRange(New Object() {"Skrót", "Opis 1", "Opis 2", "Opis 3", "Opis 4"})
        Me.ComboPoleNazwyNiestandard.Location = New System.Drawing.Point(141, 19)
        Me.ComboPoleNazwyNiestandard.Name = "ComboPoleNazwyNiestandard"
        Me.ComboPoleNazwyNiestandard.Size = New System.Drawing.Size(101, 21)
        Me.ComboPoleNazwyNiestandard.TabIndex = 1
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(22, 54)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(213, 13)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Cena sprzedaży w kolektorze i na etykiecie:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(255, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(210, 13)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "jeżeli nie jest puste, zamiast nazwy głównej"
        '
        'CheckUzyjNazwyNiestandard
        '
        Me.CheckUzyjNazwyNiestandard.AutoSize = True
        Me.CheckUzyjNazwyNiestandard.Location = New System.Drawing.Point(21, 22)
        Me.CheckUzyjNazwyNiestandard.Name = "CheckUzyjNazwyNiestandard"
        Me.CheckUzyjNazwyNiestandard.Size = New System.Drawing.Size(113, 17)
        Me.CheckUzyjNazwyNiestandard.TabIndex = 0
        Me.CheckUzyjNazwyNiestandard.Text = "Użyj nazwy z pola "
        Me.CheckUzyjNazwyNiestandard.UseVisualStyleBackColor = True
        '
        'GroupCom
        '
        Me.GroupCom.Controls.Add(Me.TextPortTCP)
        Me.GroupCom.Controls.Add(Me.Label1)
        Me.GroupCom.Controls.Add(Me.ComboAdresIP)
        Me.GroupCom.Controls.Add(Me.Label2)
        Me.GroupCom.Location = New System.Drawing.Point(3, 191)
        Me.GroupCom.Name = "GroupCom"
        Me.GroupCom.Size = New System.Drawing.Size(494, 58)
        Me.GroupCom.TabIndex = 6
        Me.GroupCom.TabStop = False
        Me.GroupCom.Text = "Nasłuchujący lokalny adres IP oraz port do odbierania połączeń od kolektorów EtDru" & _
            "k Android"
        '
        'TextPortTCP
        '
        Me.TextPortTCP.Location = New System.Drawing.Point(338, 24)
        Me.TextPortTCP.MaxLength = 6
        Me.TextPortTCP.Name = "TextPortTCP"
        Me.TextPortTCP.Size = New System.Drawing.Size(68, 20)
        Me.TextPortTCP.TabIndex = 9
        Me.TextPortTCP.Text = "4040"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(270, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(162, 18)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "&Port TCP"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ComboAdresIP
        '
        Me.ComboAdresIP.FormattingEnabled = True
        Me.ComboAdresIP.Location = New System.Drawing.Point(92, 24)
        Me.ComboAdresIP.MaxLength = 64
        Me.ComboAdresIP.Name = "ComboAdresIP"
        Me.ComboAdresIP.Size = New System.Drawing.Size(159, 21)
        Me.ComboAdresIP.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(162, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "&Adres IP"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'PanelDol
        '
        Me.PanelDol.Controls.Add(Me.ButTestCom)
        Me.PanelDol.Controls.Add(Me.ButTest)
        Me.PanelDol.Controls.Add(Me.ButZapisz)
        Me.PanelDol.Controls.Add(Me.ButAnuluj)
        Me.PanelDol.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelDol.Location = New System.Drawing.Point(8, 588)
        Me.PanelDol.Name = "PanelDol"
        Me.PanelDol.Size = New System.Drawing.Size(875, 34)
        Me.PanelDol.TabIndex = 1
        '
        'ButTestCom
        '
        Me.ButTestCom.Location = New System.Drawing.Point(204, 8)
        Me.ButTestCom.Name = "ButTestCom"
        Me.ButTestCom.Size = New System.Drawing.Size(174, 23)
        Me.ButTestCom.TabIndex = 1
        Me.ButTestCom.Text = "Test połączenia z kolektorem"
        Me.ButTestCom.Visible = False
        '
        'CheckUruchomZminimalizowane
        '
        Me.CheckUruchomZminimalizowane.AutoSize = True
        Me.CheckUruchomZminimalizowane.Location = New System.Drawing.Point(15, 14)
        Me.CheckUruchomZminimalizowane.Name = "CheckUruchomZminimalizowane"
        Me.CheckUruchomZminimalizowane.Size = New System.Drawing.Size(185, 17)
        Me.CheckUruchomZminimalizowane.TabIndex = 11
        Me.CheckUruchomZminimalizowane.Text = "Uruchom zminimalizowane w Tray"
        Me.CheckUruchomZminimalizowane.UseVisualStyleBackColor = True
        '
        'FormKonfig
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(891, 630)
        Me.Controls.Add(Me.PanelGrupy)
        Me.Controls.Add(Me.PanelGora)
        Me.Controls.Add(Me.PanelDol)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(640, 480)
        Me.Name = "FormKonfig"
        Me.Padding = New System.Windows.Forms.Padding(8)
        Me.Text = "Konfiguracja"
        Me.GroupDB.ResumeLayout(False)
        Me.GroupDB.PerformLayout()
        Me.GroupAutoryzacja.ResumeLayout(False)
        Me.GroupAutoryzacja.PerformLayout()
        Me.GroupDomyslnyRodzajTransm.ResumeLayout(False)
        Me.GroupDomyslnyRodzajTransm.PerformLayout()
        Me.GroupKodyDod.ResumeLayout(False)
        Me.GroupKodyDod.PerformLayout()
        Me.PanelGrupy.ResumeLayout(False)
        Me.PanelGora.ResumeLayout(False)
        Me.GroupSync.ResumeLayout(False)
        Me.GroupSync.PerformLayout()
        Me.GroupKatalogPlikowEdi.ResumeLayout(False)
        Me.GroupKatalogPlikowEdi.PerformLayout()
        Me.GroupMetodaSynchr.ResumeLayout(False)
        Me.GroupMetodaSynchr.PerformLayout()
        Me.GroupNazwaNiestandard.ResumeLayout(False)
        Me.GroupNazwaNiestandard.PerformLayout()
        Me.GroupCom.ResumeLayout(False)
        Me.GroupCom.PerformLayout()
        Me.PanelDol.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComboPoleCenaSprzedazy As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents CheckUruchomZminimalizowane As System.Windows.Forms.CheckBox
    Friend WithEvents GroupCom As System.Windows.Forms.GroupBox
    Friend WithEvents TextPortTCP As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ComboAdresIP As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupSync As System.Windows.Forms.GroupBox
    Friend WithEvents CheckSyncAuto As System.Windows.Forms.CheckBox
    Friend WithEvents CheckSyncPokazOkno As System.Windows.Forms.CheckBox
    Friend WithEvents GroupNazwaNiestandard As System.Windows.Forms.GroupBox
    Friend WithEvents ComboPoleNazwyNiestandard As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents CheckUzyjNazwyNiestandard As System.Windows.Forms.CheckBox
    Friend WithEvents GroupKatalogPlikowEdi As System.Windows.Forms.GroupBox
    Friend WithEvents ButWskazKatPlikowEDI As System.Windows.Forms.Button
    Friend WithEvents TextKatalogZPlikamiEDI As System.Windows.Forms.TextBox
    Friend WithEvents GroupMetodaSynchr As System.Windows.Forms.GroupBox
    Friend WithEvents RadioSyncZmianyIstotneEtyk As System.Windows.Forms.RadioButton
    Friend WithEvents RadioSyncZmianyPozaStanem As System.Windows.Forms.RadioButton
    Friend WithEvents RadioSyncWszystZmiany As System.Windows.Forms.RadioButton
    Friend WithEvents CheckUsuniete As System.Windows.Forms.CheckBox
    Friend WithEvents CheckKasujBezPytania As System.Windows.Forms.CheckBox
    Friend WithEvents ButAnuluj As System.Windows.Forms.Button
    Friend WithEvents ButZapisz As System.Windows.Forms.Button
    Friend WithEvents ButTestCom As System.Windows.Forms.Button
    Friend WithEvents TextUser As System.Windows.Forms.TextBox
    Friend WithEvents PanelGrupy As System.Windows.Forms.Panel
    Friend WithEvents PanelGora As System.Windows.Forms.Panel
    Friend WithEvents PanelDol As System.Windows.Forms.Panel
    Friend WithEvents CheckedListaGrup As System.Windows.Forms.CheckedListBox
    Friend WithEvents RadioTowZGrup As System.Windows.Forms.RadioButton
    Friend WithEvents RadioTowWszyst As System.Windows.Forms.RadioButton
    Friend WithEvents CheckKodyWazone As System.Windows.Forms.CheckBox
    Friend WithEvents CheckKodyDod As System.Windows.Forms.CheckBox
    Friend WithEvents CheckKodyKrotkie As System.Windows.Forms.CheckBox
    Friend WithEvents ComboMagazyn As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupDB As System.Windows.Forms.GroupBox
    Friend WithEvents TextPass As System.Windows.Forms.TextBox
    Friend WithEvents RadioCalaBaza As System.Windows.Forms.RadioButton
    Friend WithEvents RadioTylkoAktywne As System.Windows.Forms.RadioButton
    Friend WithEvents GroupDomyslnyRodzajTransm As System.Windows.Forms.GroupBox
    Friend WithEvents RadioUserPass As System.Windows.Forms.RadioButton
    Friend WithEvents RadioTrust As System.Windows.Forms.RadioButton
    Friend WithEvents GroupAutoryzacja As System.Windows.Forms.GroupBox
    Friend WithEvents ButTest As System.Windows.Forms.Button
    Friend WithEvents ComboPolaczeniePCM As System.Windows.Forms.ComboBox
    Friend WithEvents GroupKodyDod As System.Windows.Forms.GroupBox
    Friend WithEvents LabelUser As System.Windows.Forms.Label
    Friend WithEvents LabelPass As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
End Class
