<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSupportForm
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpShopwareVersionen = New System.Windows.Forms.GroupBox()
        Me.lblSNr3 = New System.Windows.Forms.Label()
        Me.lblSNr2 = New System.Windows.Forms.Label()
        Me.lblSNr1 = New System.Windows.Forms.Label()
        Me.lblSVersion3 = New System.Windows.Forms.Label()
        Me.lblSVersion2 = New System.Windows.Forms.Label()
        Me.lblSVersion1 = New System.Windows.Forms.Label()
        Me.grpAnfrageDetails = New System.Windows.Forms.GroupBox()
        Me.cmdAAnhaengeLoeschen = New System.Windows.Forms.Button()
        Me.cboAAnhaenge = New System.Windows.Forms.ComboBox()
        Me.cmdAAnhaenge = New System.Windows.Forms.Button()
        Me.txtAUser = New System.Windows.Forms.TextBox()
        Me.lblAUser = New System.Windows.Forms.Label()
        Me.grpAnfrage = New System.Windows.Forms.GroupBox()
        Me.txbAnfrage = New System.Windows.Forms.RichTextBox()
        Me.radAnfrage = New System.Windows.Forms.RadioButton()
        Me.radFehler = New System.Windows.Forms.RadioButton()
        Me.grpKontaktdaten = New System.Windows.Forms.GroupBox()
        Me.txtFirma = New System.Windows.Forms.TextBox()
        Me.lblFirma = New System.Windows.Forms.Label()
        Me.txtRufnummer = New System.Windows.Forms.TextBox()
        Me.txtMail = New System.Windows.Forms.TextBox()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.lblMail = New System.Windows.Forms.Label()
        Me.lblRufnummer = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.cmdMelden = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.grpFehlerDetails = New System.Windows.Forms.GroupBox()
        Me.pnlWiederholt = New System.Windows.Forms.Panel()
        Me.radWiederholtNein = New System.Windows.Forms.RadioButton()
        Me.radWiederholtJa = New System.Windows.Forms.RadioButton()
        Me.pnlTerminal = New System.Windows.Forms.Panel()
        Me.radTerminalNein = New System.Windows.Forms.RadioButton()
        Me.radTerminalJa = New System.Windows.Forms.RadioButton()
        Me.pnlReproduzierbar = New System.Windows.Forms.Panel()
        Me.radReproduzierbarNein = New System.Windows.Forms.RadioButton()
        Me.radReproduzierbarJa = New System.Windows.Forms.RadioButton()
        Me.pnlNeustart = New System.Windows.Forms.Panel()
        Me.radNeustartNein = New System.Windows.Forms.RadioButton()
        Me.radNeustartJa = New System.Windows.Forms.RadioButton()
        Me.cmdFAnhaengeLoeschen = New System.Windows.Forms.Button()
        Me.pnlClients = New System.Windows.Forms.Panel()
        Me.radClientsNein = New System.Windows.Forms.RadioButton()
        Me.radClientsJa = New System.Windows.Forms.RadioButton()
        Me.radClientsJaAlle = New System.Windows.Forms.RadioButton()
        Me.cboFAnhaenge = New System.Windows.Forms.ComboBox()
        Me.lblFAufgetreten = New System.Windows.Forms.Label()
        Me.lblFReproduzierbar = New System.Windows.Forms.Label()
        Me.lblFNeustart = New System.Windows.Forms.Label()
        Me.txtFAktion = New System.Windows.Forms.TextBox()
        Me.lblFAktion = New System.Windows.Forms.Label()
        Me.cmdFAnhaenge = New System.Windows.Forms.Button()
        Me.lblFTerminal = New System.Windows.Forms.Label()
        Me.txtFUser = New System.Windows.Forms.TextBox()
        Me.txtFWann = New System.Windows.Forms.TextBox()
        Me.lblFUser = New System.Windows.Forms.Label()
        Me.lblFWann = New System.Windows.Forms.Label()
        Me.lblFClient = New System.Windows.Forms.Label()
        Me.grpFehlerbeschreibung = New System.Windows.Forms.GroupBox()
        Me.txbFehler = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblNeusteVersion = New System.Windows.Forms.Label()
        Me.lblZumDownload = New System.Windows.Forms.Label()
        Me.linklblDownload = New System.Windows.Forms.LinkLabel()
        Me.grpITscopeVersionen = New System.Windows.Forms.GroupBox()
        Me.lblITNr2 = New System.Windows.Forms.Label()
        Me.lblITNr1 = New System.Windows.Forms.Label()
        Me.lblITVersion2 = New System.Windows.Forms.Label()
        Me.lblITVersion1 = New System.Windows.Forms.Label()
        Me.grpShopwareVersionen.SuspendLayout()
        Me.grpAnfrageDetails.SuspendLayout()
        Me.grpAnfrage.SuspendLayout()
        Me.grpKontaktdaten.SuspendLayout()
        Me.grpFehlerDetails.SuspendLayout()
        Me.pnlWiederholt.SuspendLayout()
        Me.pnlTerminal.SuspendLayout()
        Me.pnlReproduzierbar.SuspendLayout()
        Me.pnlNeustart.SuspendLayout()
        Me.pnlClients.SuspendLayout()
        Me.grpFehlerbeschreibung.SuspendLayout()
        Me.grpITscopeVersionen.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpShopwareVersionen
        '
        Me.grpShopwareVersionen.Controls.Add(Me.lblSNr3)
        Me.grpShopwareVersionen.Controls.Add(Me.lblSNr2)
        Me.grpShopwareVersionen.Controls.Add(Me.lblSNr1)
        Me.grpShopwareVersionen.Controls.Add(Me.lblSVersion3)
        Me.grpShopwareVersionen.Controls.Add(Me.lblSVersion2)
        Me.grpShopwareVersionen.Controls.Add(Me.lblSVersion1)
        Me.grpShopwareVersionen.Location = New System.Drawing.Point(12, 52)
        Me.grpShopwareVersionen.Name = "grpShopwareVersionen"
        Me.grpShopwareVersionen.Size = New System.Drawing.Size(581, 50)
        Me.grpShopwareVersionen.TabIndex = 10
        Me.grpShopwareVersionen.TabStop = False
        Me.grpShopwareVersionen.Text = "Versionen"
        '
        'lblSNr3
        '
        Me.lblSNr3.BackColor = System.Drawing.Color.Transparent
        Me.lblSNr3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSNr3.Location = New System.Drawing.Point(477, 20)
        Me.lblSNr3.Name = "lblSNr3"
        Me.lblSNr3.Size = New System.Drawing.Size(66, 20)
        Me.lblSNr3.TabIndex = 18
        Me.lblSNr3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSNr2
        '
        Me.lblSNr2.BackColor = System.Drawing.Color.Transparent
        Me.lblSNr2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSNr2.Location = New System.Drawing.Point(294, 20)
        Me.lblSNr2.Name = "lblSNr2"
        Me.lblSNr2.Size = New System.Drawing.Size(66, 20)
        Me.lblSNr2.TabIndex = 17
        Me.lblSNr2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSNr1
        '
        Me.lblSNr1.BackColor = System.Drawing.Color.Transparent
        Me.lblSNr1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSNr1.Location = New System.Drawing.Point(114, 20)
        Me.lblSNr1.Name = "lblSNr1"
        Me.lblSNr1.Size = New System.Drawing.Size(66, 20)
        Me.lblSNr1.TabIndex = 16
        Me.lblSNr1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSVersion3
        '
        Me.lblSVersion3.BackColor = System.Drawing.Color.Transparent
        Me.lblSVersion3.Location = New System.Drawing.Point(407, 20)
        Me.lblSVersion3.Name = "lblSVersion3"
        Me.lblSVersion3.Size = New System.Drawing.Size(76, 20)
        Me.lblSVersion3.TabIndex = 15
        Me.lblSVersion3.Text = "Version3"
        Me.lblSVersion3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSVersion2
        '
        Me.lblSVersion2.BackColor = System.Drawing.Color.Transparent
        Me.lblSVersion2.Location = New System.Drawing.Point(224, 20)
        Me.lblSVersion2.Name = "lblSVersion2"
        Me.lblSVersion2.Size = New System.Drawing.Size(66, 20)
        Me.lblSVersion2.TabIndex = 14
        Me.lblSVersion2.Text = "Version2"
        Me.lblSVersion2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSVersion1
        '
        Me.lblSVersion1.BackColor = System.Drawing.Color.Transparent
        Me.lblSVersion1.Location = New System.Drawing.Point(44, 20)
        Me.lblSVersion1.Name = "lblSVersion1"
        Me.lblSVersion1.Size = New System.Drawing.Size(66, 20)
        Me.lblSVersion1.TabIndex = 0
        Me.lblSVersion1.Text = "Version1"
        Me.lblSVersion1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpAnfrageDetails
        '
        Me.grpAnfrageDetails.Controls.Add(Me.cmdAAnhaengeLoeschen)
        Me.grpAnfrageDetails.Controls.Add(Me.cboAAnhaenge)
        Me.grpAnfrageDetails.Controls.Add(Me.cmdAAnhaenge)
        Me.grpAnfrageDetails.Controls.Add(Me.txtAUser)
        Me.grpAnfrageDetails.Controls.Add(Me.lblAUser)
        Me.grpAnfrageDetails.Location = New System.Drawing.Point(12, 108)
        Me.grpAnfrageDetails.Name = "grpAnfrageDetails"
        Me.grpAnfrageDetails.Size = New System.Drawing.Size(581, 76)
        Me.grpAnfrageDetails.TabIndex = 2
        Me.grpAnfrageDetails.TabStop = False
        Me.grpAnfrageDetails.Text = "Details"
        '
        'cmdAAnhaengeLoeschen
        '
        Me.cmdAAnhaengeLoeschen.Location = New System.Drawing.Point(545, 39)
        Me.cmdAAnhaengeLoeschen.Name = "cmdAAnhaengeLoeschen"
        Me.cmdAAnhaengeLoeschen.Size = New System.Drawing.Size(30, 23)
        Me.cmdAAnhaengeLoeschen.TabIndex = 3
        Me.cmdAAnhaengeLoeschen.Text = "x"
        Me.cmdAAnhaengeLoeschen.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdAAnhaengeLoeschen.UseVisualStyleBackColor = True
        '
        'cboAAnhaenge
        '
        Me.cboAAnhaenge.FormattingEnabled = True
        Me.cboAAnhaenge.Location = New System.Drawing.Point(140, 41)
        Me.cboAAnhaenge.Name = "cboAAnhaenge"
        Me.cboAAnhaenge.Size = New System.Drawing.Size(398, 21)
        Me.cboAAnhaenge.TabIndex = 2
        '
        'cmdAAnhaenge
        '
        Me.cmdAAnhaenge.Location = New System.Drawing.Point(19, 39)
        Me.cmdAAnhaenge.Name = "cmdAAnhaenge"
        Me.cmdAAnhaenge.Size = New System.Drawing.Size(115, 23)
        Me.cmdAAnhaenge.TabIndex = 1
        Me.cmdAAnhaenge.Text = "Anhänge hinzufügen"
        Me.cmdAAnhaenge.UseVisualStyleBackColor = True
        '
        'txtAUser
        '
        Me.txtAUser.Location = New System.Drawing.Point(244, 16)
        Me.txtAUser.Name = "txtAUser"
        Me.txtAUser.Size = New System.Drawing.Size(330, 20)
        Me.txtAUser.TabIndex = 0
        '
        'lblAUser
        '
        Me.lblAUser.BackColor = System.Drawing.Color.Transparent
        Me.lblAUser.Location = New System.Drawing.Point(16, 16)
        Me.lblAUser.Name = "lblAUser"
        Me.lblAUser.Size = New System.Drawing.Size(232, 20)
        Me.lblAUser.TabIndex = 1
        Me.lblAUser.Text = "Die Anfrage wird gemeldet von dem User:*"
        Me.lblAUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpAnfrage
        '
        Me.grpAnfrage.Controls.Add(Me.txbAnfrage)
        Me.grpAnfrage.Location = New System.Drawing.Point(12, 190)
        Me.grpAnfrage.Name = "grpAnfrage"
        Me.grpAnfrage.Size = New System.Drawing.Size(581, 324)
        Me.grpAnfrage.TabIndex = 3
        Me.grpAnfrage.TabStop = False
        Me.grpAnfrage.Text = " Anfrage"
        '
        'txbAnfrage
        '
        Me.txbAnfrage.Location = New System.Drawing.Point(11, 19)
        Me.txbAnfrage.Name = "txbAnfrage"
        Me.txbAnfrage.Size = New System.Drawing.Size(557, 295)
        Me.txbAnfrage.TabIndex = 0
        Me.txbAnfrage.Text = ""
        '
        'radAnfrage
        '
        Me.radAnfrage.AutoSize = True
        Me.radAnfrage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.radAnfrage.Location = New System.Drawing.Point(128, 17)
        Me.radAnfrage.Name = "radAnfrage"
        Me.radAnfrage.Size = New System.Drawing.Size(110, 17)
        Me.radAnfrage.TabIndex = 1
        Me.radAnfrage.TabStop = True
        Me.radAnfrage.Text = "Anfrage stellen"
        Me.radAnfrage.UseVisualStyleBackColor = True
        '
        'radFehler
        '
        Me.radFehler.AutoSize = True
        Me.radFehler.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.radFehler.Location = New System.Drawing.Point(18, 17)
        Me.radFehler.Name = "radFehler"
        Me.radFehler.Size = New System.Drawing.Size(104, 17)
        Me.radFehler.TabIndex = 0
        Me.radFehler.TabStop = True
        Me.radFehler.Text = "Fehler melden"
        Me.radFehler.UseVisualStyleBackColor = True
        '
        'grpKontaktdaten
        '
        Me.grpKontaktdaten.Controls.Add(Me.txtFirma)
        Me.grpKontaktdaten.Controls.Add(Me.lblFirma)
        Me.grpKontaktdaten.Controls.Add(Me.txtRufnummer)
        Me.grpKontaktdaten.Controls.Add(Me.txtMail)
        Me.grpKontaktdaten.Controls.Add(Me.txtName)
        Me.grpKontaktdaten.Controls.Add(Me.lblMail)
        Me.grpKontaktdaten.Controls.Add(Me.lblRufnummer)
        Me.grpKontaktdaten.Controls.Add(Me.lblName)
        Me.grpKontaktdaten.Location = New System.Drawing.Point(12, 520)
        Me.grpKontaktdaten.MinimumSize = New System.Drawing.Size(20, 0)
        Me.grpKontaktdaten.Name = "grpKontaktdaten"
        Me.grpKontaktdaten.Size = New System.Drawing.Size(400, 111)
        Me.grpKontaktdaten.TabIndex = 6
        Me.grpKontaktdaten.TabStop = False
        Me.grpKontaktdaten.Text = "Kontaktdaten"
        '
        'txtFirma
        '
        Me.txtFirma.BackColor = System.Drawing.SystemColors.Window
        Me.txtFirma.Location = New System.Drawing.Point(114, 19)
        Me.txtFirma.Name = "txtFirma"
        Me.txtFirma.Size = New System.Drawing.Size(267, 20)
        Me.txtFirma.TabIndex = 0
        '
        'lblFirma
        '
        Me.lblFirma.BackColor = System.Drawing.Color.Transparent
        Me.lblFirma.Location = New System.Drawing.Point(9, 19)
        Me.lblFirma.Name = "lblFirma"
        Me.lblFirma.Size = New System.Drawing.Size(100, 20)
        Me.lblFirma.TabIndex = 6
        Me.lblFirma.Text = "Firma:*"
        Me.lblFirma.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtRufnummer
        '
        Me.txtRufnummer.Location = New System.Drawing.Point(114, 59)
        Me.txtRufnummer.Name = "txtRufnummer"
        Me.txtRufnummer.Size = New System.Drawing.Size(267, 20)
        Me.txtRufnummer.TabIndex = 2
        '
        'txtMail
        '
        Me.txtMail.Location = New System.Drawing.Point(114, 79)
        Me.txtMail.Name = "txtMail"
        Me.txtMail.Size = New System.Drawing.Size(267, 20)
        Me.txtMail.TabIndex = 3
        '
        'txtName
        '
        Me.txtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtName.Location = New System.Drawing.Point(114, 39)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(267, 20)
        Me.txtName.TabIndex = 1
        '
        'lblMail
        '
        Me.lblMail.BackColor = System.Drawing.Color.Transparent
        Me.lblMail.Location = New System.Drawing.Point(9, 79)
        Me.lblMail.Name = "lblMail"
        Me.lblMail.Size = New System.Drawing.Size(100, 20)
        Me.lblMail.TabIndex = 5
        Me.lblMail.Text = "Mail-Adresse:*"
        Me.lblMail.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblRufnummer
        '
        Me.lblRufnummer.BackColor = System.Drawing.Color.Transparent
        Me.lblRufnummer.Location = New System.Drawing.Point(9, 59)
        Me.lblRufnummer.Name = "lblRufnummer"
        Me.lblRufnummer.Size = New System.Drawing.Size(100, 20)
        Me.lblRufnummer.TabIndex = 4
        Me.lblRufnummer.Text = "Rufnummer:*"
        Me.lblRufnummer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.Color.Transparent
        Me.lblName.Location = New System.Drawing.Point(9, 39)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(100, 20)
        Me.lblName.TabIndex = 3
        Me.lblName.Text = "Ansprechpartner:*"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdMelden
        '
        Me.cmdMelden.Location = New System.Drawing.Point(506, 608)
        Me.cmdMelden.Name = "cmdMelden"
        Me.cmdMelden.Size = New System.Drawing.Size(79, 23)
        Me.cmdMelden.TabIndex = 7
        Me.cmdMelden.Text = "Jetzt melden!"
        Me.cmdMelden.UseVisualStyleBackColor = True
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(421, 608)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(79, 23)
        Me.cmdClose.TabIndex = 8
        Me.cmdClose.Text = "Abbrechen"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'grpFehlerDetails
        '
        Me.grpFehlerDetails.Controls.Add(Me.pnlWiederholt)
        Me.grpFehlerDetails.Controls.Add(Me.pnlTerminal)
        Me.grpFehlerDetails.Controls.Add(Me.pnlReproduzierbar)
        Me.grpFehlerDetails.Controls.Add(Me.pnlNeustart)
        Me.grpFehlerDetails.Controls.Add(Me.cmdFAnhaengeLoeschen)
        Me.grpFehlerDetails.Controls.Add(Me.pnlClients)
        Me.grpFehlerDetails.Controls.Add(Me.cboFAnhaenge)
        Me.grpFehlerDetails.Controls.Add(Me.lblFAufgetreten)
        Me.grpFehlerDetails.Controls.Add(Me.lblFReproduzierbar)
        Me.grpFehlerDetails.Controls.Add(Me.lblFNeustart)
        Me.grpFehlerDetails.Controls.Add(Me.txtFAktion)
        Me.grpFehlerDetails.Controls.Add(Me.lblFAktion)
        Me.grpFehlerDetails.Controls.Add(Me.cmdFAnhaenge)
        Me.grpFehlerDetails.Controls.Add(Me.lblFTerminal)
        Me.grpFehlerDetails.Controls.Add(Me.txtFUser)
        Me.grpFehlerDetails.Controls.Add(Me.txtFWann)
        Me.grpFehlerDetails.Controls.Add(Me.lblFUser)
        Me.grpFehlerDetails.Controls.Add(Me.lblFWann)
        Me.grpFehlerDetails.Controls.Add(Me.lblFClient)
        Me.grpFehlerDetails.Location = New System.Drawing.Point(12, 108)
        Me.grpFehlerDetails.Name = "grpFehlerDetails"
        Me.grpFehlerDetails.Size = New System.Drawing.Size(581, 225)
        Me.grpFehlerDetails.TabIndex = 4
        Me.grpFehlerDetails.TabStop = False
        Me.grpFehlerDetails.Text = "Details"
        '
        'pnlWiederholt
        '
        Me.pnlWiederholt.Controls.Add(Me.radWiederholtNein)
        Me.pnlWiederholt.Controls.Add(Me.radWiederholtJa)
        Me.pnlWiederholt.Location = New System.Drawing.Point(244, 162)
        Me.pnlWiederholt.Name = "pnlWiederholt"
        Me.pnlWiederholt.Size = New System.Drawing.Size(294, 23)
        Me.pnlWiederholt.TabIndex = 7
        '
        'radWiederholtNein
        '
        Me.radWiederholtNein.AutoSize = True
        Me.radWiederholtNein.Location = New System.Drawing.Point(89, 3)
        Me.radWiederholtNein.Name = "radWiederholtNein"
        Me.radWiederholtNein.Size = New System.Drawing.Size(47, 17)
        Me.radWiederholtNein.TabIndex = 1
        Me.radWiederholtNein.TabStop = True
        Me.radWiederholtNein.Text = "Nein"
        Me.radWiederholtNein.UseVisualStyleBackColor = True
        '
        'radWiederholtJa
        '
        Me.radWiederholtJa.AutoSize = True
        Me.radWiederholtJa.Location = New System.Drawing.Point(3, 3)
        Me.radWiederholtJa.Name = "radWiederholtJa"
        Me.radWiederholtJa.Size = New System.Drawing.Size(36, 17)
        Me.radWiederholtJa.TabIndex = 0
        Me.radWiederholtJa.TabStop = True
        Me.radWiederholtJa.Text = "Ja"
        Me.radWiederholtJa.UseVisualStyleBackColor = True
        '
        'pnlTerminal
        '
        Me.pnlTerminal.Controls.Add(Me.radTerminalNein)
        Me.pnlTerminal.Controls.Add(Me.radTerminalJa)
        Me.pnlTerminal.Location = New System.Drawing.Point(244, 142)
        Me.pnlTerminal.Name = "pnlTerminal"
        Me.pnlTerminal.Size = New System.Drawing.Size(294, 23)
        Me.pnlTerminal.TabIndex = 6
        '
        'radTerminalNein
        '
        Me.radTerminalNein.AutoSize = True
        Me.radTerminalNein.Location = New System.Drawing.Point(89, 3)
        Me.radTerminalNein.Name = "radTerminalNein"
        Me.radTerminalNein.Size = New System.Drawing.Size(47, 17)
        Me.radTerminalNein.TabIndex = 1
        Me.radTerminalNein.TabStop = True
        Me.radTerminalNein.Text = "Nein"
        Me.radTerminalNein.UseVisualStyleBackColor = True
        '
        'radTerminalJa
        '
        Me.radTerminalJa.AutoSize = True
        Me.radTerminalJa.Location = New System.Drawing.Point(3, 3)
        Me.radTerminalJa.Name = "radTerminalJa"
        Me.radTerminalJa.Size = New System.Drawing.Size(36, 17)
        Me.radTerminalJa.TabIndex = 0
        Me.radTerminalJa.TabStop = True
        Me.radTerminalJa.Text = "Ja"
        Me.radTerminalJa.UseVisualStyleBackColor = True
        '
        'pnlReproduzierbar
        '
        Me.pnlReproduzierbar.Controls.Add(Me.radReproduzierbarNein)
        Me.pnlReproduzierbar.Controls.Add(Me.radReproduzierbarJa)
        Me.pnlReproduzierbar.Location = New System.Drawing.Point(244, 122)
        Me.pnlReproduzierbar.Name = "pnlReproduzierbar"
        Me.pnlReproduzierbar.Size = New System.Drawing.Size(294, 23)
        Me.pnlReproduzierbar.TabIndex = 5
        '
        'radReproduzierbarNein
        '
        Me.radReproduzierbarNein.AutoSize = True
        Me.radReproduzierbarNein.Location = New System.Drawing.Point(89, 3)
        Me.radReproduzierbarNein.Name = "radReproduzierbarNein"
        Me.radReproduzierbarNein.Size = New System.Drawing.Size(47, 17)
        Me.radReproduzierbarNein.TabIndex = 1
        Me.radReproduzierbarNein.TabStop = True
        Me.radReproduzierbarNein.Text = "Nein"
        Me.radReproduzierbarNein.UseVisualStyleBackColor = True
        '
        'radReproduzierbarJa
        '
        Me.radReproduzierbarJa.AutoSize = True
        Me.radReproduzierbarJa.Location = New System.Drawing.Point(3, 3)
        Me.radReproduzierbarJa.Name = "radReproduzierbarJa"
        Me.radReproduzierbarJa.Size = New System.Drawing.Size(36, 17)
        Me.radReproduzierbarJa.TabIndex = 0
        Me.radReproduzierbarJa.TabStop = True
        Me.radReproduzierbarJa.Text = "Ja"
        Me.radReproduzierbarJa.UseVisualStyleBackColor = True
        '
        'pnlNeustart
        '
        Me.pnlNeustart.Controls.Add(Me.radNeustartNein)
        Me.pnlNeustart.Controls.Add(Me.radNeustartJa)
        Me.pnlNeustart.Location = New System.Drawing.Point(244, 102)
        Me.pnlNeustart.Name = "pnlNeustart"
        Me.pnlNeustart.Size = New System.Drawing.Size(294, 23)
        Me.pnlNeustart.TabIndex = 4
        '
        'radNeustartNein
        '
        Me.radNeustartNein.AutoSize = True
        Me.radNeustartNein.Location = New System.Drawing.Point(89, 3)
        Me.radNeustartNein.Name = "radNeustartNein"
        Me.radNeustartNein.Size = New System.Drawing.Size(47, 17)
        Me.radNeustartNein.TabIndex = 1
        Me.radNeustartNein.TabStop = True
        Me.radNeustartNein.Text = "Nein"
        Me.radNeustartNein.UseVisualStyleBackColor = True
        '
        'radNeustartJa
        '
        Me.radNeustartJa.AutoSize = True
        Me.radNeustartJa.Location = New System.Drawing.Point(3, 3)
        Me.radNeustartJa.Name = "radNeustartJa"
        Me.radNeustartJa.Size = New System.Drawing.Size(36, 17)
        Me.radNeustartJa.TabIndex = 0
        Me.radNeustartJa.TabStop = True
        Me.radNeustartJa.Text = "Ja"
        Me.radNeustartJa.UseVisualStyleBackColor = True
        '
        'cmdFAnhaengeLoeschen
        '
        Me.cmdFAnhaengeLoeschen.Location = New System.Drawing.Point(544, 192)
        Me.cmdFAnhaengeLoeschen.Name = "cmdFAnhaengeLoeschen"
        Me.cmdFAnhaengeLoeschen.Size = New System.Drawing.Size(30, 23)
        Me.cmdFAnhaengeLoeschen.TabIndex = 10
        Me.cmdFAnhaengeLoeschen.Text = "x"
        Me.cmdFAnhaengeLoeschen.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.cmdFAnhaengeLoeschen.UseVisualStyleBackColor = True
        '
        'pnlClients
        '
        Me.pnlClients.Controls.Add(Me.radClientsNein)
        Me.pnlClients.Controls.Add(Me.radClientsJa)
        Me.pnlClients.Controls.Add(Me.radClientsJaAlle)
        Me.pnlClients.Location = New System.Drawing.Point(244, 82)
        Me.pnlClients.Name = "pnlClients"
        Me.pnlClients.Size = New System.Drawing.Size(294, 23)
        Me.pnlClients.TabIndex = 3
        '
        'radClientsNein
        '
        Me.radClientsNein.AutoSize = True
        Me.radClientsNein.Location = New System.Drawing.Point(179, 3)
        Me.radClientsNein.Name = "radClientsNein"
        Me.radClientsNein.Size = New System.Drawing.Size(47, 17)
        Me.radClientsNein.TabIndex = 2
        Me.radClientsNein.TabStop = True
        Me.radClientsNein.Text = "Nein"
        Me.radClientsNein.UseVisualStyleBackColor = True
        '
        'radClientsJa
        '
        Me.radClientsJa.AutoSize = True
        Me.radClientsJa.Location = New System.Drawing.Point(89, 3)
        Me.radClientsJa.Name = "radClientsJa"
        Me.radClientsJa.Size = New System.Drawing.Size(84, 17)
        Me.radClientsJa.TabIndex = 1
        Me.radClientsJa.TabStop = True
        Me.radClientsJa.Text = "Ja vereinzelt"
        Me.radClientsJa.UseVisualStyleBackColor = True
        '
        'radClientsJaAlle
        '
        Me.radClientsJaAlle.AutoSize = True
        Me.radClientsJaAlle.Location = New System.Drawing.Point(3, 3)
        Me.radClientsJaAlle.Name = "radClientsJaAlle"
        Me.radClientsJaAlle.Size = New System.Drawing.Size(80, 17)
        Me.radClientsJaAlle.TabIndex = 0
        Me.radClientsJaAlle.TabStop = True
        Me.radClientsJaAlle.Text = "Ja auf Allen"
        Me.radClientsJaAlle.UseVisualStyleBackColor = True
        '
        'cboFAnhaenge
        '
        Me.cboFAnhaenge.FormattingEnabled = True
        Me.cboFAnhaenge.Location = New System.Drawing.Point(150, 194)
        Me.cboFAnhaenge.Name = "cboFAnhaenge"
        Me.cboFAnhaenge.Size = New System.Drawing.Size(388, 21)
        Me.cboFAnhaenge.TabIndex = 9
        '
        'lblFAufgetreten
        '
        Me.lblFAufgetreten.BackColor = System.Drawing.Color.Transparent
        Me.lblFAufgetreten.Location = New System.Drawing.Point(16, 162)
        Me.lblFAufgetreten.Name = "lblFAufgetreten"
        Me.lblFAufgetreten.Size = New System.Drawing.Size(231, 20)
        Me.lblFAufgetreten.TabIndex = 28
        Me.lblFAufgetreten.Text = "Trat der Fehler schon einmal auf?"
        Me.lblFAufgetreten.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFReproduzierbar
        '
        Me.lblFReproduzierbar.BackColor = System.Drawing.Color.Transparent
        Me.lblFReproduzierbar.Location = New System.Drawing.Point(16, 122)
        Me.lblFReproduzierbar.Name = "lblFReproduzierbar"
        Me.lblFReproduzierbar.Size = New System.Drawing.Size(231, 20)
        Me.lblFReproduzierbar.TabIndex = 25
        Me.lblFReproduzierbar.Text = "Ist der Fehler reproduzierbar?"
        Me.lblFReproduzierbar.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFNeustart
        '
        Me.lblFNeustart.BackColor = System.Drawing.Color.Transparent
        Me.lblFNeustart.Location = New System.Drawing.Point(16, 102)
        Me.lblFNeustart.Name = "lblFNeustart"
        Me.lblFNeustart.Size = New System.Drawing.Size(231, 20)
        Me.lblFNeustart.TabIndex = 22
        Me.lblFNeustart.Text = "Wurde bereits ein Neustart durchgeführt?"
        Me.lblFNeustart.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFAktion
        '
        Me.txtFAktion.Location = New System.Drawing.Point(244, 56)
        Me.txtFAktion.Name = "txtFAktion"
        Me.txtFAktion.Size = New System.Drawing.Size(330, 20)
        Me.txtFAktion.TabIndex = 2
        '
        'lblFAktion
        '
        Me.lblFAktion.BackColor = System.Drawing.Color.Transparent
        Me.lblFAktion.Location = New System.Drawing.Point(16, 56)
        Me.lblFAktion.Name = "lblFAktion"
        Me.lblFAktion.Size = New System.Drawing.Size(231, 20)
        Me.lblFAktion.TabIndex = 19
        Me.lblFAktion.Text = "Bei welcher Aktion tritt der Fehler auf?*"
        Me.lblFAktion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdFAnhaenge
        '
        Me.cmdFAnhaenge.Location = New System.Drawing.Point(19, 194)
        Me.cmdFAnhaenge.Name = "cmdFAnhaenge"
        Me.cmdFAnhaenge.Size = New System.Drawing.Size(125, 23)
        Me.cmdFAnhaenge.TabIndex = 8
        Me.cmdFAnhaenge.Text = "Anhänge hinzufügen"
        Me.cmdFAnhaenge.UseVisualStyleBackColor = True
        '
        'lblFTerminal
        '
        Me.lblFTerminal.BackColor = System.Drawing.Color.Transparent
        Me.lblFTerminal.Location = New System.Drawing.Point(16, 142)
        Me.lblFTerminal.Name = "lblFTerminal"
        Me.lblFTerminal.Size = New System.Drawing.Size(231, 20)
        Me.lblFTerminal.TabIndex = 16
        Me.lblFTerminal.Text = "Wird ein Terminalserver verwendet?"
        Me.lblFTerminal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtFUser
        '
        Me.txtFUser.Location = New System.Drawing.Point(244, 36)
        Me.txtFUser.Name = "txtFUser"
        Me.txtFUser.Size = New System.Drawing.Size(330, 20)
        Me.txtFUser.TabIndex = 1
        '
        'txtFWann
        '
        Me.txtFWann.Location = New System.Drawing.Point(244, 16)
        Me.txtFWann.Name = "txtFWann"
        Me.txtFWann.Size = New System.Drawing.Size(330, 20)
        Me.txtFWann.TabIndex = 0
        '
        'lblFUser
        '
        Me.lblFUser.BackColor = System.Drawing.Color.Transparent
        Me.lblFUser.Location = New System.Drawing.Point(16, 36)
        Me.lblFUser.Name = "lblFUser"
        Me.lblFUser.Size = New System.Drawing.Size(231, 20)
        Me.lblFUser.TabIndex = 1
        Me.lblFUser.Text = "Der Fehler wird gemeldet von dem User:*"
        Me.lblFUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFWann
        '
        Me.lblFWann.BackColor = System.Drawing.Color.Transparent
        Me.lblFWann.Location = New System.Drawing.Point(16, 16)
        Me.lblFWann.Name = "lblFWann"
        Me.lblFWann.Size = New System.Drawing.Size(231, 20)
        Me.lblFWann.TabIndex = 0
        Me.lblFWann.Text = "Wann trat der Fehler das erste Mal auf?*"
        Me.lblFWann.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblFClient
        '
        Me.lblFClient.BackColor = System.Drawing.Color.Transparent
        Me.lblFClient.Location = New System.Drawing.Point(16, 82)
        Me.lblFClient.Name = "lblFClient"
        Me.lblFClient.Size = New System.Drawing.Size(242, 20)
        Me.lblFClient.TabIndex = 13
        Me.lblFClient.Text = "Tritt der Fehler auch auf anderen Clients auf?"
        Me.lblFClient.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpFehlerbeschreibung
        '
        Me.grpFehlerbeschreibung.Controls.Add(Me.txbFehler)
        Me.grpFehlerbeschreibung.Location = New System.Drawing.Point(12, 339)
        Me.grpFehlerbeschreibung.Name = "grpFehlerbeschreibung"
        Me.grpFehlerbeschreibung.Size = New System.Drawing.Size(581, 175)
        Me.grpFehlerbeschreibung.TabIndex = 5
        Me.grpFehlerbeschreibung.TabStop = False
        Me.grpFehlerbeschreibung.Text = "ausführliche Fehlerbeschreibung"
        '
        'txbFehler
        '
        Me.txbFehler.Location = New System.Drawing.Point(11, 19)
        Me.txbFehler.Name = "txbFehler"
        Me.txbFehler.Size = New System.Drawing.Size(557, 146)
        Me.txbFehler.TabIndex = 0
        Me.txbFehler.Text = ""
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(422, 580)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(78, 20)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "* Pflichtfelder"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblNeusteVersion
        '
        Me.lblNeusteVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblNeusteVersion.Location = New System.Drawing.Point(253, 9)
        Me.lblNeusteVersion.Name = "lblNeusteVersion"
        Me.lblNeusteVersion.Size = New System.Drawing.Size(290, 20)
        Me.lblNeusteVersion.TabIndex = 24
        Me.lblNeusteVersion.Text = "Sie nutzen nicht die neuste Version unserer Schnittstelle!"
        Me.lblNeusteVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblZumDownload
        '
        Me.lblZumDownload.BackColor = System.Drawing.Color.Transparent
        Me.lblZumDownload.Location = New System.Drawing.Point(253, 29)
        Me.lblZumDownload.Name = "lblZumDownload"
        Me.lblZumDownload.Size = New System.Drawing.Size(89, 20)
        Me.lblZumDownload.TabIndex = 25
        Me.lblZumDownload.Text = "zum Download:"
        Me.lblZumDownload.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'linklblDownload
        '
        Me.linklblDownload.Location = New System.Drawing.Point(335, 33)
        Me.linklblDownload.Name = "linklblDownload"
        Me.linklblDownload.Size = New System.Drawing.Size(228, 16)
        Me.linklblDownload.TabIndex = 27
        Me.linklblDownload.TabStop = True
        Me.linklblDownload.Text = "www.supportvendor.example/service/downloads/"
        '
        'grpITscopeVersionen
        '
        Me.grpITscopeVersionen.Controls.Add(Me.lblITNr2)
        Me.grpITscopeVersionen.Controls.Add(Me.lblITNr1)
        Me.grpITscopeVersionen.Controls.Add(Me.lblITVersion2)
        Me.grpITscopeVersionen.Controls.Add(Me.lblITVersion1)
        Me.grpITscopeVersionen.Location = New System.Drawing.Point(12, 52)
        Me.grpITscopeVersionen.Name = "grpITscopeVersionen"
        Me.grpITscopeVersionen.Size = New System.Drawing.Size(581, 50)
        Me.grpITscopeVersionen.TabIndex = 41
        Me.grpITscopeVersionen.TabStop = False
        Me.grpITscopeVersionen.Text = "Versionen"
        '
        'lblITNr2
        '
        Me.lblITNr2.BackColor = System.Drawing.Color.Transparent
        Me.lblITNr2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblITNr2.Location = New System.Drawing.Point(410, 20)
        Me.lblITNr2.Name = "lblITNr2"
        Me.lblITNr2.Size = New System.Drawing.Size(66, 20)
        Me.lblITNr2.TabIndex = 18
        Me.lblITNr2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblITNr1
        '
        Me.lblITNr1.BackColor = System.Drawing.Color.Transparent
        Me.lblITNr1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblITNr1.Location = New System.Drawing.Point(160, 20)
        Me.lblITNr1.Name = "lblITNr1"
        Me.lblITNr1.Size = New System.Drawing.Size(66, 20)
        Me.lblITNr1.TabIndex = 17
        Me.lblITNr1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblITVersion2
        '
        Me.lblITVersion2.BackColor = System.Drawing.Color.Transparent
        Me.lblITVersion2.Location = New System.Drawing.Point(340, 20)
        Me.lblITVersion2.Name = "lblITVersion2"
        Me.lblITVersion2.Size = New System.Drawing.Size(66, 20)
        Me.lblITVersion2.TabIndex = 14
        Me.lblITVersion2.Text = "Version2"
        Me.lblITVersion2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblITVersion1
        '
        Me.lblITVersion1.BackColor = System.Drawing.Color.Transparent
        Me.lblITVersion1.Location = New System.Drawing.Point(90, 20)
        Me.lblITVersion1.Name = "lblITVersion1"
        Me.lblITVersion1.Size = New System.Drawing.Size(66, 20)
        Me.lblITVersion1.TabIndex = 0
        Me.lblITVersion1.Text = "Version1"
        Me.lblITVersion1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmSupportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(605, 643)
        Me.Controls.Add(Me.grpShopwareVersionen)
        Me.Controls.Add(Me.grpITscopeVersionen)
        Me.Controls.Add(Me.linklblDownload)
        Me.Controls.Add(Me.lblZumDownload)
        Me.Controls.Add(Me.lblNeusteVersion)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.grpFehlerbeschreibung)
        Me.Controls.Add(Me.grpFehlerDetails)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdMelden)
        Me.Controls.Add(Me.grpKontaktdaten)
        Me.Controls.Add(Me.radFehler)
        Me.Controls.Add(Me.radAnfrage)
        Me.Controls.Add(Me.grpAnfrage)
        Me.Controls.Add(Me.grpAnfrageDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSupportForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Supportfall melden!"
        Me.grpShopwareVersionen.ResumeLayout(False)
        Me.grpAnfrageDetails.ResumeLayout(False)
        Me.grpAnfrageDetails.PerformLayout()
        Me.grpAnfrage.ResumeLayout(False)
        Me.grpKontaktdaten.ResumeLayout(False)
        Me.grpKontaktdaten.PerformLayout()
        Me.grpFehlerDetails.ResumeLayout(False)
        Me.grpFehlerDetails.PerformLayout()
        Me.pnlWiederholt.ResumeLayout(False)
        Me.pnlWiederholt.PerformLayout()
        Me.pnlTerminal.ResumeLayout(False)
        Me.pnlTerminal.PerformLayout()
        Me.pnlReproduzierbar.ResumeLayout(False)
        Me.pnlReproduzierbar.PerformLayout()
        Me.pnlNeustart.ResumeLayout(False)
        Me.pnlNeustart.PerformLayout()
        Me.pnlClients.ResumeLayout(False)
        Me.pnlClients.PerformLayout()
        Me.grpFehlerbeschreibung.ResumeLayout(False)
        Me.grpITscopeVersionen.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grpShopwareVersionen As System.Windows.Forms.GroupBox
    Friend WithEvents grpAnfrageDetails As System.Windows.Forms.GroupBox
    Friend WithEvents grpAnfrage As System.Windows.Forms.GroupBox
    Friend WithEvents txbAnfrage As System.Windows.Forms.RichTextBox
    Friend WithEvents radAnfrage As System.Windows.Forms.RadioButton
    Friend WithEvents radFehler As System.Windows.Forms.RadioButton
    Friend WithEvents grpKontaktdaten As System.Windows.Forms.GroupBox
    Friend WithEvents cmdMelden As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblAUser As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblMail As System.Windows.Forms.Label
    Friend WithEvents lblRufnummer As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtAUser As System.Windows.Forms.TextBox
    Friend WithEvents txtRufnummer As System.Windows.Forms.TextBox
    Friend WithEvents txtMail As System.Windows.Forms.TextBox
    Friend WithEvents lblSVersion1 As System.Windows.Forms.Label
    Friend WithEvents lblSVersion3 As System.Windows.Forms.Label
    Friend WithEvents lblSVersion2 As System.Windows.Forms.Label
    Friend WithEvents cmdAAnhaenge As System.Windows.Forms.Button
    Friend WithEvents grpFehlerDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblFReproduzierbar As System.Windows.Forms.Label
    Friend WithEvents lblFNeustart As System.Windows.Forms.Label
    Friend WithEvents txtFAktion As System.Windows.Forms.TextBox
    Friend WithEvents lblFAktion As System.Windows.Forms.Label
    Friend WithEvents cmdFAnhaenge As System.Windows.Forms.Button
    Friend WithEvents lblFTerminal As System.Windows.Forms.Label
    Friend WithEvents lblFClient As System.Windows.Forms.Label
    Friend WithEvents txtFUser As System.Windows.Forms.TextBox
    Friend WithEvents txtFWann As System.Windows.Forms.TextBox
    Friend WithEvents lblFUser As System.Windows.Forms.Label
    Friend WithEvents lblFWann As System.Windows.Forms.Label
    Friend WithEvents grpFehlerbeschreibung As System.Windows.Forms.GroupBox
    Friend WithEvents txbFehler As System.Windows.Forms.RichTextBox
    Friend WithEvents lblFAufgetreten As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblNeusteVersion As System.Windows.Forms.Label
    Friend WithEvents lblZumDownload As System.Windows.Forms.Label
    Friend WithEvents linklblDownload As System.Windows.Forms.LinkLabel
    Friend WithEvents cboFAnhaenge As System.Windows.Forms.ComboBox
    Friend WithEvents cmdFAnhaengeLoeschen As System.Windows.Forms.Button
    Friend WithEvents cmdAAnhaengeLoeschen As System.Windows.Forms.Button
    Friend WithEvents cboAAnhaenge As System.Windows.Forms.ComboBox
    Friend WithEvents pnlClients As System.Windows.Forms.Panel
    Friend WithEvents radClientsNein As System.Windows.Forms.RadioButton
    Friend WithEvents radClientsJa As System.Windows.Forms.RadioButton
    Friend WithEvents radClientsJaAlle As System.Windows.Forms.RadioButton
    Friend WithEvents pnlWiederholt As System.Windows.Forms.Panel
    Friend WithEvents radWiederholtNein As System.Windows.Forms.RadioButton
    Friend WithEvents radWiederholtJa As System.Windows.Forms.RadioButton
    Friend WithEvents pnlTerminal As System.Windows.Forms.Panel
    Friend WithEvents radTerminalNein As System.Windows.Forms.RadioButton
    Friend WithEvents radTerminalJa As System.Windows.Forms.RadioButton
    Friend WithEvents pnlReproduzierbar As System.Windows.Forms.Panel
    Friend WithEvents radReproduzierbarNein As System.Windows.Forms.RadioButton
    Friend WithEvents radReproduzierbarJa As System.Windows.Forms.RadioButton
    Friend WithEvents pnlNeustart As System.Windows.Forms.Panel
    Friend WithEvents radNeustartNein As System.Windows.Forms.RadioButton
    Friend WithEvents radNeustartJa As System.Windows.Forms.RadioButton
    Friend WithEvents grpITscopeVersionen As System.Windows.Forms.GroupBox
    Friend WithEvents lblITVersion2 As System.Windows.Forms.Label
    Friend WithEvents lblITVersion1 As System.Windows.Forms.Label
    Friend WithEvents lblFirma As System.Windows.Forms.Label
    Friend WithEvents txtFirma As System.Windows.Forms.TextBox
    Friend WithEvents lblSNr3 As System.Windows.Forms.Label
    Friend WithEvents lblSNr2 As System.Windows.Forms.Label
    Friend WithEvents lblSNr1 As System.Windows.Forms.Label
    Friend WithEvents lblITNr2 As System.Windows.Forms.Label
    Friend WithEvents lblITNr1 As System.Windows.Forms.Label
End Class
