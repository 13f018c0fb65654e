Partial Class frmConfig
    Inherits System.Windows.Forms.Form

    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents NavPanel As System.Windows.Forms.Panel
    Friend WithEvents pnlTelephony As System.Windows.Forms.Panel
    Friend WithEvents pnlInterface As System.Windows.Forms.Panel
    Friend WithEvents pnlDialing As System.Windows.Forms.Panel
    Friend WithEvents pnlCRM As System.Windows.Forms.Panel
    Friend WithEvents pnlVersions As System.Windows.Forms.Panel
    Friend WithEvents pnlLog As System.Windows.Forms.Panel
    Friend WithEvents DataGridViewImageColumn2 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewImageColumn1 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewImageColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents setDialAppImport As System.Windows.Forms.Button
    Friend WithEvents setDialAppEdit As System.Windows.Forms.Button
    Friend WithEvents setDialAppDelete As System.Windows.Forms.Button
    Friend WithEvents setDialAppAdd As System.Windows.Forms.Button
    Friend WithEvents setDeviceMode2 As System.Windows.Forms.RadioButton
    Friend WithEvents setDeviceMode1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents setAnswerAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents setRingingAction As System.Windows.Forms.ComboBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents btnWaitingPlay As System.Windows.Forms.Button
    Friend WithEvents btnRingingPlay As System.Windows.Forms.Button
    Friend WithEvents setSoundMute As System.Windows.Forms.CheckBox
    Friend WithEvents btnWaitingLoad As System.Windows.Forms.Button
    Friend WithEvents setWaitingSound As System.Windows.Forms.TextBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents btnRingingLoad As System.Windows.Forms.Button
    Friend WithEvents setRingingSound As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents setDialWebLink As System.Windows.Forms.CheckBox
    Friend WithEvents setDialApp As System.Windows.Forms.CheckBox
    Friend WithEvents setDialClipboard As System.Windows.Forms.CheckBox
    Friend WithEvents setServerDetect As System.Windows.Forms.Button
    Friend WithEvents setServer As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents setUserPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents setUserName As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents setUserMode3 As System.Windows.Forms.RadioButton
    Friend WithEvents setUserMode2 As System.Windows.Forms.RadioButton
    Friend WithEvents setUserMode1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents setAppEnable As System.Windows.Forms.Button
    Friend WithEvents Label107 As System.Windows.Forms.Label
    Friend WithEvents setAppType As System.Windows.Forms.ComboBox
    Friend WithEvents setAppTestResult As System.Windows.Forms.TextBox
    Friend WithEvents Label106 As System.Windows.Forms.Label
    Friend WithEvents setAppTestShow As System.Windows.Forms.Button
    Friend WithEvents Label109 As System.Windows.Forms.Label

    ''' <summary>
    ''' Creates the controls the code uses, each named after its field. Left the section list
    ''' (NavPanel in SplitContainer1.Panel1), right the picM header over PagePanel, which holds the
    ''' page panels; ItemClick shows one of them at a time.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ClientSize = New System.Drawing.Size(690, 560)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmConfig"
        Me.Text = "Configuration"

        ' Save/Cancel bar, then the split: the bar docks first, being added last
        Me.SplitContainer1 = New SplitContainer With {.Name = "SplitContainer1", .Size = New Size(690, 516), .Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1, .IsSplitterFixed = True}
        Me.Controls.Add(SplitContainer1)
        Me.Panel1 = Ctl(Of Panel)("Panel1", Me, "", 0, 0, 690, 44)
        Panel1.Dock = DockStyle.Bottom
        Me.btnSave = Btn("btnSave", Panel1, "&Save", 500, 9)
        Me.btnCancel = Btn("btnCancel", Panel1, "Cancel", 594, 9)
        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
        SplitContainer1.SplitterDistance = 190

        Me.NavPanel = Ctl(Of Panel)("NavPanel", SplitContainer1.Panel1, "", 0, 0, 190, 516)
        NavPanel.Dock = DockStyle.Fill
        NavPanel.AutoScroll = True
        NavPanel.BackColor = Color.White
        Me.PagePanel = Ctl(Of Panel)("PagePanel", SplitContainer1.Panel2, "", 0, 40, 496, 476)
        PagePanel.Dock = DockStyle.Fill
        Me.picM = Ctl(Of PictureBox)("picM", SplitContainer1.Panel2, "", 0, 0, 496, 40)
        picM.Dock = DockStyle.Top
        picM.BackColor = Color.SteelBlue
        Me.lblPagePic = Ctl(Of PictureBox)("lblPagePic", picM, "", 464, 7, 24, 24)
        lblPagePic.SizeMode = PictureBoxSizeMode.CenterImage
        Me.lblPageText = Ctl(Of Label)("lblPageText", picM, "", 6, 6, 400, 28)
        lblPageText.Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        lblPageText.ForeColor = Color.White
        lblPageText.BackColor = Color.Transparent

        Me.pnlTelephony = Page("pnlTelephony")
        Me.pnlInterface = Page("pnlInterface")
        Me.pnlDialing = Page("pnlDialing")
        Me.pnlEvents = Page("pnlEvents")
        Me.pnlRecording = Page("pnlRecording")
        Me.pnlSocial = Page("pnlSocial")
        Me.pnlCRM = Page("pnlCRM")
        Me.pnlVersions = Page("pnlVersions")
        Me.pnlLog = Page("pnlLog")

        ' Telephony: server, then the devUC panel or the plug-in's own control in the same place
        Lbl(pnlTelephony, "Ser&ver:", 12, 12)
        Me.setServer = Ctl(Of TextBox)("setServer", pnlTelephony, "", 130, 12, 230, 23)
        Me.setServerDetect = Btn("setServerDetect", pnlTelephony, "De&tect", 370, 11)
        Me.pnlDevUC = Ctl(Of Panel)("pnlDevUC", pnlTelephony, "", 0, 45, 470, 168)
        Lbl(pnlDevUC, "E&xtension:", 12, 0)
        Me.setDeviceAddress = Ctl(Of TextBox)("setDeviceAddress", pnlDevUC, "", 130, 0, 120, 23)
        Me.setUserMode1 = Ctl(Of RadioButton)("setUserMode1", pnlDevUC, "Use my &Windows login", 12, 32, 440, 22)
        Me.setUserMode2 = Ctl(Of RadioButton)("setUserMode2", pnlDevUC, "Use this user &name and password:", 12, 56, 440, 22)
        Lbl(pnlDevUC, "User name:", 32, 82, 95)
        Me.setUserName = Ctl(Of TextBox)("setUserName", pnlDevUC, "", 130, 82, 200, 23)
        Lbl(pnlDevUC, "Password:", 32, 111, 95)
        Me.setUserPassword = Ctl(Of TextBox)("setUserPassword", pnlDevUC, "", 130, 111, 200, 23)
        setUserPassword.PasswordChar = "*"c
        Me.setUserMode3 = Ctl(Of RadioButton)("setUserMode3", pnlDevUC, "N&o login", 12, 140, 440, 22)
        Me.pnldevOther = Ctl(Of Panel)("pnldevOther", pnlTelephony, "", 0, 45, 470, 168)
        Me.pnlUserMode = Ctl(Of Panel)("pnlUserMode", pnlTelephony, "", 0, 218, 470, 90)
        Me.setDeviceMode1 = Ctl(Of RadioButton)("setDeviceMode1", pnlUserMode, "Settings for &all users of this computer", 12, 0, 440, 22)
        Me.setDeviceMode2 = Ctl(Of RadioButton)("setDeviceMode2", pnlUserMode, "Settings for this &user only", 12, 24, 440, 22)
        Me.lMode = Ctl(Of Label)("lMode", pnlUserMode, "&Licence:", 12, 60, 110, 20)
        Me.cmbMode = Cmb("cmbMode", pnlUserMode, 130, 57, 230)
        Me.pnlNet35 = Ctl(Of Panel)("pnlNet35", pnlTelephony, "", 0, 320, 470, 44)
        Ctl(Of Label)("", pnlNet35, "Microsoft .NET Framework 3.5 is not installed: some integrations may not load.", 12, 0, 440, 40)

        ' Interface: call actions, previews, sounds, language and skin, start-up, clear buttons
        Lbl(pnlInterface, "When the phone &rings:", 12, 12, 180)
        Me.setRingingAction = Cmb("setRingingAction", pnlInterface, 200, 12, 250)
        Lbl(pnlInterface, "When a call is ans&wered:", 12, 41, 180)
        Me.setAnswerAction = Cmb("setAnswerAction", pnlInterface, 200, 41, 250)
        Lbl(pnlInterface, "When &dialling out:", 12, 70, 180)
        Me.setOutboundAction = Cmb("setOutboundAction", pnlInterface, 200, 70, 250)
        Me.setPreviewCall = Ctl(Of CheckBox)("setPreviewCall", pnlInterface, "Show a &preview of incoming calls", 12, 100, 440, 22)
        Me.setPreviewMsg = Ctl(Of CheckBox)("setPreviewMsg", pnlInterface, "Show a preview of incoming &messages", 12, 124, 440, 22)
        Lbl(pnlInterface, "Ringing sound:", 12, 154)
        Me.setRingingSound = Ctl(Of TextBox)("setRingingSound", pnlInterface, "", 130, 154, 230, 23)
        Me.btnRingingLoad = Btn("btnRingingLoad", pnlInterface, "...", 366, 153, 30)
        Me.btnRingingPlay = Btn("btnRingingPlay", pnlInterface, "Play", 400, 153, 50)
        Lbl(pnlInterface, "Waiting sound:", 12, 183)
        Me.setWaitingSound = Ctl(Of TextBox)("setWaitingSound", pnlInterface, "", 130, 183, 230, 23)
        Me.btnWaitingLoad = Btn("btnWaitingLoad", pnlInterface, "...", 366, 182, 30)
        Me.btnWaitingPlay = Btn("btnWaitingPlay", pnlInterface, "Play", 400, 182, 50)
        Me.pnlMessage1 = Ctl(Of Panel)("pnlMessage1", pnlInterface, "", 0, 209, 470, 29)
        Lbl(pnlMessage1, "Message sound:", 12, 3)
        Me.setMessageSound = Ctl(Of TextBox)("setMessageSound", pnlMessage1, "", 130, 3, 230, 23)
        Me.btnMessageLoad = Btn("btnMessageLoad", pnlMessage1, "...", 366, 2, 30)
        Me.btnMessagePlay = Btn("btnMessagePlay", pnlMessage1, "Play", 400, 2, 50)
        Me.pnlMessages1b = Ctl(Of Panel)("pnlMessages1b", pnlInterface, "", 0, 240, 470, 160)
        Me.setSoundMute = Ctl(Of CheckBox)("setSoundMute", pnlMessages1b, "Mute other &sounds while the phone is in use", 12, 0, 440, 22)
        Lbl(pnlMessages1b, "Lan&guage:", 12, 30)
        Me.cmbLanguage = Cmb("cmbLanguage", pnlMessages1b, 130, 30, 230)
        Lbl(pnlMessages1b, "S&kin:", 12, 59)
        Me.cmbBranding = Cmb("cmbBranding", pnlMessages1b, 130, 59, 230)
        Me.setSysStartup = Ctl(Of CheckBox)("setSysStartup", pnlMessages1b, "Start &automatically when I log in", 12, 90, 440, 22)
        Me.btnClearHints = Btn("btnClearHints", pnlMessages1b, "Show all &hints again", 12, 120, 150)
        Me.btnClearRecent = Btn("btnClearRecent", pnlMessages1b, "Clear r&ecent list", 170, 120, 150)

        ' Dialing: the four ways of dialing, the text box rules, what counts as a valid number
        Me.setDialClipboard = Ctl(Of CheckBox)("setDialClipboard", pnlDialing, "Dial numbers copied to the &clipboard", 12, 8, 440, 22)
        Me.setDialWebLink = Ctl(Of CheckBox)("setDialWebLink", pnlDialing, "Dial telephone &links in web pages", 12, 32, 440, 22)
        Me.setDialTapi = Ctl(Of CheckBox)("setDialTapi", pnlDialing, "&TAPI dialing", 12, 56, 440, 22)
        Me.setDialApp = Ctl(Of CheckBox)("setDialApp", pnlDialing, "Dial from text boxes in these &applications:", 12, 80, 440, 22)
        Me.Column10 = Col(Of DataGridViewImageColumn)("", 22)
        Me.Column2 = Col(Of DataGridViewTextBoxColumn)("Type", 70)
        Me.Column1 = Col(Of DataGridViewTextBoxColumn)("Application/Domain", 120)
        Me.Column8 = Col(Of DataGridViewTextBoxColumn)("Form/Page", 110)
        Me.Column9 = Col(Of DataGridViewTextBoxColumn)("Textbox", 0)
        Me.grdDialing = Grid("grdDialing", pnlDialing, 12, 106, 448, 150, Column10, Column2, Column1, Column8, Column9)
        Me.setDialAppAdd = Btn("setDialAppAdd", pnlDialing, "&Add...", 12, 262)
        Me.setDialAppEdit = Btn("setDialAppEdit", pnlDialing, "&Edit...", 103, 262)
        Me.setDialAppDelete = Btn("setDialAppDelete", pnlDialing, "&Delete", 194, 262)
        Me.setDialAppImport = Btn("setDialAppImport", pnlDialing, "&Import...", 285, 262)
        Me.setDialAppExport = Btn("setDialAppExport", pnlDialing, "E&xport...", 376, 262)
        Lbl(pnlDialing, "Valid numbers have at least", 12, 304, 180)
        Me.setDialValidMin = Ctl(Of TextBox)("setDialValidMin", pnlDialing, "", 200, 304, 50, 23)
        Lbl(pnlDialing, "and at most", 12, 333, 180)
        Me.setDialValidMax = Ctl(Of TextBox)("setDialValidMax", pnlDialing, "", 200, 333, 50, 23)
        Lbl(pnlDialing, "digits, and start with:", 12, 362, 180)
        Me.setDialValidStart = Ctl(Of TextBox)("setDialValidStart", pnlDialing, "", 200, 362, 120, 23)

        ' Events
        Lbl(pnlEvents, "Run a program or add a button when a call event happens:", 12, 8, 440)
        Me.DataGridViewImageColumn7 = Col(Of DataGridViewImageColumn)("", 22)
        Me.DataGridViewTextBoxColumn16 = Col(Of DataGridViewTextBoxColumn)("Event", 110)
        Me.DataGridViewTextBoxColumn18 = Col(Of DataGridViewTextBoxColumn)("Application", 0)
        Me.DataGridViewTextBoxColumn17 = Col(Of DataGridViewTextBoxColumn)("Parameters", 100)
        Me.Column13 = Col(Of DataGridViewTextBoxColumn)("Text", 80)
        Me.grdEvents = Grid("grdEvents", pnlEvents, 12, 34, 448, 222, DataGridViewImageColumn7, DataGridViewTextBoxColumn16, DataGridViewTextBoxColumn18, DataGridViewTextBoxColumn17, Column13)
        Me.setEventAdd = Btn("setEventAdd", pnlEvents, "&Add...", 12, 262)
        Me.setEventEdit = Btn("setEventEdit", pnlEvents, "&Edit...", 103, 262)
        Me.setEventDelete = Btn("setEventDelete", pnlEvents, "&Delete", 194, 262)
        Me.setEventImport = Btn("setEventImport", pnlEvents, "&Import...", 285, 262)
        Me.setEventExport = Btn("setEventExport", pnlEvents, "E&xport...", 376, 262)

        ' Recording
        Me.setRecEnable = Ctl(Of CheckBox)("setRecEnable", pnlRecording, "Show the &recording controls", 12, 8, 440, 22)
        Me.setRecMute = Ctl(Of CheckBox)("setRecMute", pnlRecording, "&Mute recording in these applications:", 12, 32, 440, 22)
        Me.DataGridViewImageColumn6 = Col(Of DataGridViewImageColumn)("", 22)
        Me.DataGridViewTextBoxColumn13 = Col(Of DataGridViewTextBoxColumn)("Type", 70)
        Me.DataGridViewTextBoxColumn14 = Col(Of DataGridViewTextBoxColumn)("Application/Domain", 120)
        Me.DataGridViewTextBoxColumn15 = Col(Of DataGridViewTextBoxColumn)("Form/Page", 110)
        Me.Column14 = Col(Of DataGridViewTextBoxColumn)("Title", 0)
        Me.grdRecording = Grid("grdRecording", pnlRecording, 12, 58, 448, 198, DataGridViewImageColumn6, DataGridViewTextBoxColumn13, DataGridViewTextBoxColumn14, DataGridViewTextBoxColumn15, Column14)
        Me.setRecAdd = Btn("setRecAdd", pnlRecording, "&Add...", 12, 262)
        Me.setRecEdit = Btn("setRecEdit", pnlRecording, "&Edit...", 103, 262)
        Me.setRecDelete = Btn("setRecDelete", pnlRecording, "&Delete", 194, 262)
        Me.setRecImport = Btn("setRecImport", pnlRecording, "&Import...", 285, 262)
        Me.setRecExport = Btn("setRecExport", pnlRecording, "E&xport...", 376, 262)
        Lbl(pnlRecording, "Resume recording after (seconds):", 12, 304, 230)
        Me.setRecResumeDelay = Ctl(Of TextBox)("setRecResumeDelay", pnlRecording, "", 250, 304, 60, 23)

        ' Social networking
        Lbl(pnlSocial, "Social networks:", 12, 8, 440)
        Me.DataGridViewImageColumn8 = Col(Of DataGridViewImageColumn)("", 22)
        Me.DataGridViewTextBoxColumn19 = Col(Of DataGridViewTextBoxColumn)("Name", 0)
        Me.DataGridViewTextBoxColumn20 = Col(Of DataGridViewTextBoxColumn)("Type", 160)
        Me.DataGridViewTextBoxColumn21 = Col(Of DataGridViewTextBoxColumn)("State", 80)
        Me.grdSocial = Grid("grdSocial", pnlSocial, 12, 34, 448, 222, DataGridViewImageColumn8, DataGridViewTextBoxColumn19, DataGridViewTextBoxColumn20, DataGridViewTextBoxColumn21)
        Me.setSocAdd = Btn("setSocAdd", pnlSocial, "&Add...", 12, 262)
        Me.setSocEdit = Btn("setSocEdit", pnlSocial, "&Edit...", 103, 262)
        Me.setSocDelete = Btn("setSocDelete", pnlSocial, "&Delete", 194, 262)

        ' CRM integration: type, name, Set/Enable/Disable, Delete, the add-in's option panels, a test
        Lbl(pnlCRM, "&Integration:", 12, 12, 95)
        Me.setAppType = Cmb("setAppType", pnlCRM, 110, 12, 250)
        Lbl(pnlCRM, "&Name:", 12, 41, 95)
        Me.setAppName = Ctl(Of TextBox)("setAppName", pnlCRM, "", 110, 41, 250, 23)
        Me.setAppEnable = Btn("setAppEnable", pnlCRM, "S&et", 370, 11)
        Me.btnDelete = Btn("btnDelete", pnlCRM, "&Delete", 370, 40)
        Me.pnlCRMOptions = Ctl(Of Panel)("pnlCRMOptions", pnlCRM, "", 0, 74, 470, 0)
        Me.pnlCRMTest = Ctl(Of Panel)("pnlCRMTest", pnlCRM, "", 0, 80, 470, 150)
        Lbl(pnlCRMTest, "Test with the number:", 12, 3, 140)
        Me.setAppTestTel = Ctl(Of TextBox)("setAppTestTel", pnlCRMTest, "", 155, 3, 140, 23)
        Me.setAppTestSearch = Btn("setAppTestSearch", pnlCRMTest, "Sea&rch", 302, 2, 75)
        Me.setAppTestShow = Btn("setAppTestShow", pnlCRMTest, "S&how", 382, 2, 75)
        Me.setAppTestResult = Ctl(Of TextBox)("setAppTestResult", pnlCRMTest, "", 12, 34, 448, 110)
        setAppTestResult.Multiline = True
        setAppTestResult.ReadOnly = True
        setAppTestResult.ScrollBars = ScrollBars.Vertical
        setAppTestSearch.Enabled = False
        setAppTestShow.Enabled = False

        ' Versions: product information and every program file's version
        Me.Panel5 = Ctl(Of Panel)("Panel5", pnlVersions, "", 0, 0, 480, 108)
        Me.AboutLogo = Ctl(Of PictureBox)("AboutLogo", Panel5, "", 370, 8, 100, 64)
        AboutLogo.SizeMode = PictureBoxSizeMode.Zoom
        Me.lProduct = Ctl(Of Label)("lProduct", Panel5, "", 12, 8, 350, 22)
        lProduct.Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)
        Me.lVersion = Ctl(Of Label)("lVersion", Panel5, "", 12, 32, 350, 20)
        Me.verUrl = Ctl(Of LinkLabel)("verUrl", Panel5, "", 12, 54, 350, 20)
        Me.lCopyright = Ctl(Of Label)("lCopyright", Panel5, "", 12, 76, 350, 20)
        Me.DataGridViewImageColumn1 = Col(Of DataGridViewImageColumn)("", 22)
        Me.DataGridViewTextBoxColumn1 = Col(Of DataGridViewTextBoxColumn)("File", 0)
        Me.DataGridViewTextBoxColumn2 = Col(Of DataGridViewTextBoxColumn)("Version", 110)
        Me.DataGridViewTextBoxColumn3 = Col(Of DataGridViewTextBoxColumn)("Date", 130)
        Me.verGrid = Grid("verGrid", pnlVersions, 12, 112, 448, 260, DataGridViewImageColumn1, DataGridViewTextBoxColumn1, DataGridViewTextBoxColumn2, DataGridViewTextBoxColumn3)
        Me.verCopy = Btn("verCopy", pnlVersions, "&Copy", 12, 380)

        ' Log: the devices and, while logging is on, their log lines
        Me.logEnabled = Ctl(Of CheckBox)("logEnabled", pnlLog, "&Logging enabled", 12, 8, 440, 22)
        Me.DataGridViewImageColumn5 = Col(Of DataGridViewImageColumn)("", 22)
        Me.DataGridViewTextBoxColumn12 = Col(Of DataGridViewTextBoxColumn)("Device", 0)
        Me.DataGridViewTextBoxColumn11 = Col(Of DataGridViewTextBoxColumn)("Short name", 130)
        Me.Column11 = Col(Of DataGridViewTextBoxColumn)("State", 90)
        Me.logDevices = Grid("logDevices", pnlLog, 12, 34, 448, 110, DataGridViewImageColumn5, DataGridViewTextBoxColumn12, DataGridViewTextBoxColumn11, Column11)
        Me.DataGridViewImageColumn2 = Col(Of DataGridViewImageColumn)("", 22)
        Me.Column7 = Col(Of DataGridViewTextBoxColumn)("Time", 120)
        Me.DataGridViewTextBoxColumn5 = Col(Of DataGridViewTextBoxColumn)("Device", 90)
        Me.DataGridViewTextBoxColumn6 = Col(Of DataGridViewTextBoxColumn)("Data", 0)
        Me.logGrid = Grid("logGrid", pnlLog, 12, 150, 448, 222, DataGridViewImageColumn2, Column7, DataGridViewTextBoxColumn5, DataGridViewTextBoxColumn6)
        Me.logCopy = Btn("logCopy", pnlLog, "&Copy", 12, 380)

        ' The rule grids follow their check boxes (setDialApp, setRecMute), which start unchecked.
        ' Edit, delete and export need a selected row; the grids' SelectionChanged keep them in step
        grdDialing.Enabled = False
        grdRecording.Enabled = False
        For Each b As Button In New Button() {setDialAppEdit, setDialAppDelete, setDialAppExport, setEventEdit, setEventDelete, setEventExport, setRecEdit, setRecDelete, setRecExport, setSocEdit, setSocDelete}
            b.Enabled = False
        Next

        Me.dlgImport = New OpenFileDialog()
        Me.dlgExport = New SaveFileDialog()
        AddHandler Me.Load, AddressOf frmConfig_Load
        AddHandler Me.FormClosed, AddressOf frmConfig_FormClosed
        Me.ResumeLayout(False)
    End Sub

    Private Function Ctl(Of T As {Control, New})(ByVal sName As String, ByVal oParent As Control, ByVal sText As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As T
        Dim c As New T
        c.Name = sName
        c.Text = sText
        c.SetBounds(x, y, w, h)
        oParent.Controls.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' A caption in front of a field; no code reads these, so they have no field.
    ''' </summary>
    Private Sub Lbl(ByVal oParent As Control, ByVal sText As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal w As Integer = 115)
        Ctl(Of Label)("", oParent, sText, x, y + 3, w, 20)
    End Sub

    Private Function Btn(ByVal sName As String, ByVal oParent As Control, ByVal sText As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal w As Integer = 85) As Button
        Return Ctl(Of Button)(sName, oParent, sText, x, y, w, 26)
    End Function

    Private Function Cmb(ByVal sName As String, ByVal oParent As Control, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer) As ComboBox
        Cmb = Ctl(Of ComboBox)(sName, oParent, "", x, y, w, 23)
        Cmb.DropDownStyle = ComboBoxStyle.DropDownList
    End Function

    ''' <summary>
    ''' A page panel in PagePanel, hidden until ItemClick shows it.
    ''' </summary>
    Private Function Page(ByVal sName As String) As Panel
        Page = Ctl(Of Panel)(sName, PagePanel, "", 0, 0, 496, 476)
        Page.Dock = DockStyle.Fill
        Page.AutoScroll = True
        Page.Visible = False
    End Function

    ''' <summary>
    ''' A grid column; width 0 fills the space left.
    ''' </summary>
    Private Function Col(Of T As {DataGridViewColumn, New})(ByVal sHeader As String, ByVal nWidth As Integer) As T
        Col = New T
        Col.HeaderText = sHeader
        If nWidth = 0 Then Col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill Else Col.Width = nWidth
    End Function

    ''' <summary>
    ''' A read-only grid of whole-row selection without a new-row line; column 0 is the image.
    ''' </summary>
    Private Function Grid(ByVal sName As String, ByVal oParent As Control, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal ParamArray cols() As DataGridViewColumn) As DataGridView
        Grid = Ctl(Of DataGridView)(sName, oParent, "", x, y, w, h)
        Grid.AllowUserToAddRows = False
        Grid.AllowUserToDeleteRows = False
        Grid.AllowUserToResizeRows = False
        Grid.ReadOnly = True
        Grid.MultiSelect = False
        Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Grid.RowHeadersVisible = False
        Grid.BackgroundColor = Color.White
        Grid.Columns.AddRange(cols)
    End Function

End Class
