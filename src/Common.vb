''' <summary>
''' The program's globals and shared helpers, and its start (Sub Main): the local settings, the
''' sign-in, the main device, the tray and the windows its actions open.
''' </summary>
Public Module Common

  '--- globals

  Public gSession As UCClient.Session
  Public gDevice As UCClient.Interfaces.IDevice
  Public gTranslate As UCClient.Translation
  Public gTrayMenu As TrayMenu
  Public gfrmDial As frmDial
  Public RingTimer As RingTimerClass
  ''' <summary>The local settings merged with the signed-in user's server profile.</summary>
  Public xCombinedSettings As UCClient.dbPacket = New UCClient.dbPacket("Settings")
  ''' <summary>The folder name under the user's application data.</summary>
  Public gAppName As String = "FenviLor"
  Public gAppDisplayName As String = "FenviLor"
  ''' <summary>MACHINE or USER: where the device settings are kept.</summary>
  Public gDeviceMode As String = "MACHINE"
  Public gAccounts As New List(Of UCClient.Interfaces.IDevice)
  Public gxAddins As UCClient.dbPacket
  ''' <summary>"@@@" until the clipboard is first read.</summary>
  Public gLastClipText As String = "@@@"
  Public gLastDialWindow As IntPtr
  Public ClipDialing As Boolean = False
  Public gNoTransparency As Boolean = False
  Public UCServer As String = ""
  ''' <summary>The open chat threads, ",id,id,".</summary>
  Public m_ActiveThreads As String = ","
  Public devCommon As UCClient.Interfaces.IDevicePeers
  Public AccountManagementGlobal As UCClient.AccountManagement

  Private m_Settings As UCClient.dbPacket
  Private m_ContactCache As New Dictionary(Of String, UCClient.dbPacket)
  Private m_Host As Form
  ''' <summary>The tray menu (Menu.xml), built at the start and again after a saved Settings.</summary>
  Private m_Menu As UCClient.dbPacket
  Private m_Windows As New Dictionary(Of String, Form)

  '--- the start

  <STAThread()>
  Public Sub Main()
    Application.EnableVisualStyles()
    AddHandler Application.ThreadException, Sub(s, e) DealError(e.Exception.Message & "  @  " & e.Exception.TargetSite?.Name)
    If Start() Then
      Application.Run()
      ' The tray, with its menu, goes before the program ends: not to the finalizers.
      m_Host.Dispose()
    End If
  End Sub

  ''' <summary>Everything the start does before the message loop: settings, sign-in, device,
  ''' tray. False when the sign-in was given up or the main device did not start.</summary>
  Public Function Start() As Boolean
    On Error GoTo eTrap
    LoadSettings()
    gAppDisplayName = GetSetting("Machine\ApplicationName", gAppName)
    ' The web pages that the recording wizard can pick (the Internet Explorer stand-in lists them).
    SHDocVw.ShellWindows.PagesFile = GetSetting("Machine\PagesFile", "")

    ' Sign in with the local settings; a failed sign-in opens the settings until it works.
    gSession = New UCClient.Session
    Do Until SignIn()
      If Not Configure(gAppDisplayName & " - " & QT("Sign in failed")) Then Return False
    Loop
    gTranslate = gSession.GetTranslation(My.Application.Info.ProductName, xCombinedSettings.Value("User\Language"))
    CombineSettings()

    ' The main device: the built-in one, or the device library the settings name.
    gDeviceMode = UCase(xCombinedSettings.Value("Machine\DeviceMode", "MACHINE"))
    Dim xDevice As UCClient.dbPacket = xCombinedSettings.SubPacket(gDeviceMode & "\Devices\MainDevice", True).Clone("Config")
    Dim sDevice As String = xDevice.Value("ShortName", "devUC.Device")
    xDevice.Value("Extension") = xDevice.Value("Device")
    xDevice.Value("DropFolder") = xDevice.Value("DropFolder", System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), gAppName, "Drop"))
    System.IO.Directory.CreateDirectory(xDevice.Value("DropFolder"))
    Dim oDevice As Object
    If UCase(sDevice) = "DEVUC.DEVICE" Then
      oDevice = New UCClient.Device
    Else
      oDevice = CreateNetObjectFrom(System.IO.Path.Combine(My.Application.Info.DirectoryPath, Left(sDevice, InStrRev(sDevice, ".") - 1) & ".dll"), sDevice)
    End If
    Dim xResult As UCClient.dbResult = oDevice.Initialize(xDevice)
    Dim bStarted As Boolean = xResult.Success
    If Not bStarted Then DealError(QT("The device did not start") & ": " & xResult.Reason & " " & xResult.ErrorText & "  @  Common.Start")
    gDevice = oDevice
    AddHandler gDevice.DeviceEvent, AddressOf Device_DeviceEvent
    UCClient.AccountManagement.Register(gDevice)
    gAccounts.Add(gDevice)
    AccountManagementGlobal = New UCClient.AccountManagement("")
    LinkAddressBooks()
    devCommon = gSession.CommonDevice
    RingTimer = New RingTimerClass
    LoadBranding()
    gfrmDial = New frmDial
    m_ActiveThreads = ","

    ' The tray lives on a hidden form, so its actions are marshalled to this thread.
    m_Host = New Form
    m_Host.ShowInTaskbar = False
    gTrayMenu = New TrayMenu
    m_Host.Controls.Add(gTrayMenu)
    Dim hHandle As IntPtr = m_Host.Handle
    hHandle = gTrayMenu.Handle
    AddHandler gTrayMenu.DoAction, AddressOf RunAction
    ApplySettings()
    ' The program's own folder (CodeBase: a test runner's shadow copy of the program lacks Menu.xml).
    m_Menu = UCClient.UCDatabase.StringToPacket(System.IO.File.ReadAllText(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath), "Menu.xml")))
    gTrayMenu.Initialize(gAppDisplayName, m_Menu, gDevice)
    Return bStarted
eTrap:
    DealError(Err.Description & "  @  Common.Start")
    Resume Next
  End Function

  Private Function SignIn() As Boolean
    On Error GoTo eTrap
    UCServer = GetSetting("Machine\Server", "127.0.0.1")
    Dim sMode As String = GetSetting("Machine\UserMode", "SIMPLE")
    Dim sUser As String = GetSetting("User\Username", "")
    ' Windows sign-in (NT) uses the account the program runs under.
    If Len(sUser) = 0 AndAlso UCase(sMode) = "NT" Then sUser = Environment.UserName
    Return gSession.Connect(UCServer, sUser, GetSetting("User\Password", ""), sMode, DataFile())
eTrap:
    DealError(Err.Description & "  @  Common.SignIn")
    Return False
  End Function

  ''' <summary>The server's data file: the setting Machine\DataFile, else the sample beside the
  ''' program or in the repository's stubs folder.</summary>
  Private Function DataFile() As String
    Dim sFile As String = GetSetting("Machine\DataFile", "")
    If Len(sFile) > 0 Then Return sFile
    For Each sFile In New String() {System.IO.Path.Combine(My.Application.Info.DirectoryPath, "SampleData.xml"),
                                    System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..", "..", "..", "..", "stubs", "SampleData.xml")}
      If System.IO.File.Exists(sFile) Then Return System.IO.Path.GetFullPath(sFile)
    Next
    Return ""
  End Function

  ''' <summary>The flags the tray, the previews and the dialing take from the settings.</summary>
  Private Sub ApplySettings()
    On Error GoTo eTrap
    gNoTransparency = (UCase(xCombinedSettings.Value("User\Interface\Branding")) = "NONE")
    ClipDialing = IsTrue(xCombinedSettings.Value("User\Dialing\ClipboardOn"))
    gTrayMenu.PreviewCalls = IsTrue(xCombinedSettings.Value("User\Interface\Preview", "1"))
    gTrayMenu.PreviewMessages = IsTrue(xCombinedSettings.Value("User\Interface\PreviewMessage", "1"))
    gTrayMenu.SupportDtmf = TypeOf gDevice Is UCClient.Interfaces.IDeviceTelephony
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.ApplySettings")
    Resume Next
  End Sub

  ''' <summary>Links the enabled CRM integrations of the settings that are not yet among the accounts.</summary>
  Private Sub LinkAddressBooks()
    On Error GoTo eTrap
    ' The enabled CRM integrations of the settings, linked as address books.
    For Each xCrm As UCClient.dbPacket In xCombinedSettings.SubPacket(gDeviceMode & "\Devices").SubPackets("CRM")
      If IsTrue(xCrm.Value("Disabled")) Then Continue For
      ' A book already among the accounts (linked, or failed to load) is not added again.
      Dim bListed As Boolean = False
      For Each oDevice As UCClient.Interfaces.IDevice In gAccounts
        If String.Equals(oDevice.Id, CStr(xCrm.Value("Id")), StringComparison.OrdinalIgnoreCase) Then bListed = True
      Next
      If bListed Then Continue For
      Dim oBook As Object = CreateNetObjectFrom(System.IO.Path.Combine(My.Application.Info.DirectoryPath, xCrm.Value("Filename")), xCrm.Value("ShortName"))
      If Not TypeOf oBook Is UCClient.Interfaces.IDeviceContacts Then Continue For
      oBook.SetProperty("Translation", gTranslate)
      gAccounts.Add(oBook)
      If oBook.Initialize(xCrm).Success AndAlso oBook.Load().Success Then UCClient.AccountManagement.Register(oBook)
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.LinkAddressBooks")
    Resume Next
  End Sub

  ''' <summary>Runs the settings dialog on the current settings and keeps what it returns.</summary>
  Private Function Configure(ByVal sCaption As String) As Boolean
    On Error GoTo eTrap
    Dim f As New frmConfig
    Dim xResult As UCClient.dbResult = f.AttemptConfigure(sCaption, xCombinedSettings.Clone(""))
    If xResult Is Nothing OrElse Not xResult.Success Then Return False
    m_Settings = xResult.Packet.Clone("Settings")
    SaveSettings()
    xCombinedSettings = m_Settings.Clone("")
    gTranslate = gSession.GetTranslation(My.Application.Info.ProductName, xCombinedSettings.Value("User\Language"))
    If gTrayMenu IsNot Nothing Then
      ApplySettings()
      gTrayMenu.Initialize(gAppDisplayName, m_Menu, gDevice)
      LinkAddressBooks()
    End If
    Return True
eTrap:
    DealError(Err.Description & "  @  Common.Configure")
    Return False
  End Function

  '--- the actions the tray and the windows raise

  ''' <summary>Handles TrayMenu.DoAction and the windows' DoAction: each action of a ";" chain
  ''' does what its name says.</summary>
  Public Sub RunAction(ByVal sCommand As String, ByVal xValues As UCClient.dbPacket)
    On Error GoTo eTrap
    For Each sAction As String In Split(Replace(sCommand & "", "~~", ";"), ";")
      Dim sName As String = UCase(Trim(Left(sAction, InStr(sAction & "(", "(") - 1)))
      ' The first bare argument: "Dial(123)" gives "123", "setread(Message,Id=5)" gives "Message".
      Dim sParam As String = Mid(sAction, InStr(sAction & "(", "(") + 1)
      If Right(sParam, 1) = ")" Then sParam = Left(sParam, Len(sParam) - 1)
      sParam = Left(sParam, InStr(sParam & ",", ",") - 1)
      If InStr(sParam, "=") > 0 Then sParam = ""
      ' A clicked hint balloon ("#<hint>") is recorded as shown, as closing it is.
      If Left(sName, 1) = "#" Then SaveSetting("User\Hint\" & Mid(Trim(sAction), 2), "1")

      Select Case sName
        Case "DIAL"
          Dim sDestination As String = GetParam(sAction, "Destination")
          If Len(sDestination) = 0 Then sDestination = sParam
          CType(gDevice, UCClient.Interfaces.IDeviceTelephony).MakeCall(sDestination)
        Case "SHOWCALL"
          ShowCall(sParam, Nothing)
        Case "MESSAGE", "NEWMESSAGE"
          OpenChat(sAction, xValues)
        Case "SETREAD"
          CType(gDevice, UCClient.Interfaces.IDeviceMessaging).SetRead(sParam, GetParam(sAction, "Id"), True)
        Case "OTHERHISTORY"
          Dim xFilter As New UCClient.dbFilter
          If xValues IsNot Nothing Then
            For Each xField As UCClient.dbPacket In xValues.SubPacket("Filter").SubPackets
              xFilter.Add(xField.Name, xField.Value(""))
            Next
          End If
          Dim cHistory As New CallHistory
          Dim fHistory As Form = ShowInWindow(cHistory, QT("Call history") & ": " & GetParam(sAction, "Name"), "", 600, 400)
          Dim ts As New ToolStrip
          ts.Tag = cHistory
          ts.Items.Add(QT("Filter") & "...", Nothing, AddressOf FilterCallHistory).Name = "tsFilter"
          ts.Items("tsFilter").Tag = xFilter.Clone()
          fHistory.Controls.Add(ts)
          cHistory.Initialize("CONNECTION", xFilter)
        Case "SENDDIGITS"
          Dim fDigits As New frmDigits
          fDigits.Device = CType(gDevice, UCClient.Interfaces.IDeviceTelephony)
          fDigits.ConnectionId = GetParam(sAction, "ConnectionId")
          If Len(fDigits.ConnectionId) = 0 Then fDigits.ConnectionId = sParam
          fDigits.Show()
          fDigits.Activate()
        Case "MULTIACTION"
          Dim oDevice As Object = AccountManagementGlobal.GetDevice(GetParam(sAction, "DeviceId"))
          If oDevice IsNot Nothing Then oDevice.DoAction("MultiAction", "", xValues)
        Case "CLICK", "DOUBLECLICK"
          OpenWindow("Presence")
        Case "OPEN"
          OpenWindow(sParam)
        Case "SETTINGS"
          Configure("")
        Case "EXIT"
          gTrayMenu.TrayIcon.Visible = False
          Application.Exit()
      End Select
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.RunAction")
    Resume Next
  End Sub

  ''' <summary>Opens (or brings back) the window a menu item names, each holding one control.</summary>
  Private Sub OpenWindow(ByVal sName As String)
    On Error GoTo eTrap
    Dim f As Form = Nothing
    If m_Windows.TryGetValue(UCase(sName), f) AndAlso Not f.IsDisposed Then
      f.WindowState = FormWindowState.Normal
      f.Activate()
      Exit Sub
    End If

    Select Case UCase(sName)
      Case "STATUS"
        Dim c As New SessionStatus
        f = ShowInWindow(c, QT("Status"), sName, 500, 240)
        c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony))
        c.Dock = DockStyle.Top
        StatusTiles(f)
      Case "PRESENCE"
        Dim c As New PresenceList
        ShowInWindow(c, QT("Presence"), sName, 360, 520)
        c.ExtendedSupport = True
        AddHandler c.DoAction, AddressOf RunAction
        c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), "LAST")
      Case "OPERATOR"
        Dim c As New PresenceView
        ShowInWindow(c, QT("Operator view"), sName, 640, 480)
        c.ShowActions = True
        AddHandler c.DoAction, AddressOf RunAction
        c.Initialize(devCommon, "USER", New UCClient.dbFilter, "OPERATOR")
      Case "CONTACTS"
        Dim c As New Contacts
        f = ShowInWindow(c, QT("Contacts"), sName, 560, 420)
        ' A search bar: the text (Enter searches) in the company directory or the linked address books.
        Dim ts As New ToolStrip
        ts.Tag = c
        Dim txtSearch As New ToolStripTextBox("txtSearch")
        ' Mono sizes a tool strip's text box by its text; its minimum size keeps it open.
        txtSearch.TextBox.MinimumSize = New Size(200, 0)
        Dim cmbSource As New ToolStripComboBox("cmbSource")
        cmbSource.Size = New Size(160, 23)
        cmbSource.DropDownStyle = ComboBoxStyle.DropDownList
        cmbSource.Items.AddRange(New Object() {QT("Company directory"), QT("Address books")})
        cmbSource.SelectedIndex = 0
        ts.Items.AddRange(New ToolStripItem() {New ToolStripLabel(QT("Search")), txtSearch, cmbSource})
        AddHandler txtSearch.KeyDown, AddressOf SearchContacts
        AddHandler cmbSource.SelectedIndexChanged, AddressOf SearchContacts
        f.Controls.Add(ts)
        c.Initialize(New UCClient.dbFilter)
      Case "CALLHISTORY"
        ' The signed-in user's calls: the line's own log (dial, show call, play, contacts, live calls).
        Dim c As New CallHistory
        f = ShowInWindow(c, QT("Call history"), sName, 600, 400)
        c.Initialize(gDevice)
      Case "MESSAGES"
        Dim c As New MessageHistory
        ShowInWindow(c, QT("Messages"), sName, 560, 420)
        AddHandler c.DoAction, AddressOf RunAction
        c.Initialize(gDevice)
    End Select
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.OpenWindow")
    Resume Next
  End Sub

  ''' <summary>Below the line in the Status window: the user's own presence, then a tile per live
  ''' call of the line (errors go to OpenWindow's handler).</summary>
  Private Sub StatusTiles(ByVal f As Form)
    Dim pnlTiles As New Panel With {.Name = "pnlTiles", .Dock = DockStyle.Fill, .AutoScroll = True}
    f.Controls.Add(pnlTiles)
    ' Docked last, the panel fills what the line (docked at the top) leaves.
    pnlTiles.BringToFront()
    Dim p As New Presence With {.Dock = DockStyle.Top}
    pnlTiles.Controls.Add(p)
    AddHandler p.DoAction, AddressOf RunAction
    p.Initialize("USER", New UCClient.dbFilter("Id", gSession.User.Id))
    For Each xConn As UCClient.dbPacket In CType(gDevice.GetProperty("Connections"), UCClient.dbPacket).SubPackets
      CallTile(pnlTiles, "CONNECTIONUPDATE", xConn.Id)
    Next
    Dim hCalls As UCClient.Interfaces.IDevice.DeviceEventEventHandler = Sub(x) CallTile(pnlTiles, UCase(x.Value("Event")), x.Id)
    AddHandler gDevice.DeviceEvent, hCalls
    AddHandler f.FormClosed, Sub() RemoveHandler gDevice.DeviceEvent, hCalls
  End Sub

  ''' <summary>The Status window's call tiles: a CallItem added when a connection of the line
  ''' appears, removed when the connection is removed.</summary>
  Private Sub CallTile(ByVal pnl As Control, ByVal sEvent As String, ByVal sId As String)
    On Error GoTo eTrap
    If pnl.IsDisposed Then Exit Sub
    If pnl.InvokeRequired Then
      pnl.BeginInvoke(New Action(Of Control, String, String)(AddressOf CallTile), pnl, sEvent, sId)
      Exit Sub
    End If
    Select Case sEvent
      Case "CONNECTIONUPDATE"
        If pnl.Controls.ContainsKey("Call" & sId) Then Exit Sub
        Dim c As New CallItem With {.Name = "Call" & sId, .Dock = DockStyle.Top}
        pnl.Controls.Add(c)
        ' Docked in reverse order: the newest call goes last, below the others.
        pnl.Controls.SetChildIndex(c, 0)
        c.Initialize("CONNECTION", New UCClient.dbFilter("Id", sId))
      Case "CONNECTIONREMOVE"
        If pnl.Controls.ContainsKey("Call" & sId) Then pnl.Controls("Call" & sId).Dispose()
    End Select
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.CallTile")
    Resume Next
  End Sub

  ''' <summary>Shows a control docked in a plain window; a named window is opened only once.</summary>
  Private Function ShowInWindow(ByVal ctl As Control, ByVal sTitle As String, ByVal sName As String, ByVal nWidth As Integer, ByVal nHeight As Integer) As Form
    Dim f As New Form
    f.Text = sTitle
    f.ClientSize = New Size(nWidth, nHeight)
    f.StartPosition = FormStartPosition.CenterScreen
    ctl.Dock = DockStyle.Fill
    f.Controls.Add(ctl)
    If Len(sName) > 0 Then m_Windows(UCase(sName)) = f
    f.Show()
    ' The default skin with a branding library that holds the border's images: the skinned border.
    If UCase(xCombinedSettings.Value("User\Interface\Branding", "BRANDED")) = "BRANDED" AndAlso GetBrandingImage("SliderL") IsNot Nothing Then
      Dim fOuter As New frmOuter
      fOuter.Initialize(f, "Slider", True)
      fOuter.Show()
      f.BringToFront()
    End If
    Return f
  End Function

  ''' <summary>Enter in the Contacts window's search box, or another choice of where to search: the
  ''' contacts whose name holds the text, in the company directory or the linked address books.</summary>
  Private Sub SearchContacts(ByVal sender As Object, ByVal e As EventArgs)
    On Error GoTo eTrap
    If TypeOf e Is KeyEventArgs Then
      If CType(e, KeyEventArgs).KeyCode <> Keys.Enter Then Exit Sub
      CType(e, KeyEventArgs).SuppressKeyPress = True
    End If
    Dim ts As ToolStrip = CType(sender, ToolStripItem).Owner
    Dim c As Contacts = ts.Tag
    Dim xFilter As New UCClient.dbFilter
    xFilter.Value("DisplayName") = Trim(ts.Items("txtSearch").Text)
    xFilter.SubPacket("DisplayName").Attribute("Operator") = "Like"
    If CType(ts.Items("cmbSource"), ToolStripComboBox).SelectedIndex = 1 Then
      c.Initialize(devCommon, xFilter)
    Else
      c.Initialize(xFilter)
    End If
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.SearchContacts")
    Resume Next
  End Sub

  ''' <summary>A peer's Call history window's Filter button: the filter dialog on the window's calls.</summary>
  Private Sub FilterCallHistory(ByVal sender As Object, ByVal e As EventArgs)
    On Error GoTo eTrap
    Dim c As CallHistory = CType(sender, ToolStripItem).Owner.Tag
    If c.ConfigureFilter("", Nothing).Success Then
      ' The dialog's filter replaces the whole filter: the window keeps to the peer's (the button's) fields.
      For Each xField As UCClient.dbPacket In CType(sender, ToolStripItem).Tag.SubPackets
        c.Filter.Value(xField.Name) = xField.Value("")
      Next
      c.Redraw()
    End If
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.FilterCallHistory")
    Resume Next
  End Sub

  ''' <summary>Opens a chat: on a thread (ThreadMessageId=), to a destination (Destination=), on
  ''' the message it is given, or a new one.</summary>
  Private Sub OpenChat(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)
    On Error GoTo eTrap
    Dim c As New Chat
    Dim f As Form = ShowInWindow(c, QT("Message"), "", 420, 480)
    AddHandler c.DoAction, AddressOf RunAction
    AddHandler c.EscapePressed, AddressOf Chat_EscapePressed
    Dim sThread As String = GetParam(sAction, "ThreadMessageId")
    Dim sDestination As String = GetParam(sAction, "Destination")
    ' A message of the user's own opens on its thread, as the chat goes to the other side of it.
    If Len(sThread & sDestination) = 0 AndAlso xValues IsNot Nothing AndAlso xValues.Valid AndAlso xValues.Value("CreateUser\Id") = gSession.User.Id Then sThread = xValues.Value("ThreadMessageId")
    If Len(sThread) > 0 Then
      ' The thread's latest message from someone else seeds the chat (its sender becomes the
      ' destination); a thread of the user's own messages only is addressed to their Destination.
      If xValues Is Nothing OrElse xValues.Value("ThreadMessageId") <> sThread OrElse xValues.Value("CreateUser\Id") = gSession.User.Id Then
        xValues = New UCClient.dbPacket("Message", "ThreadMessageId=" & sThread)
        Dim xResult As UCClient.dbResult = CType(gDevice, UCClient.Interfaces.IDeviceMessaging).GetMessages(New UCClient.dbFilter("ThreadMessageId", sThread), 100)
        If xResult.Success Then
          For Each xMessage As UCClient.dbPacket In xResult.Entities
            If xMessage.Value("CreateUser\Id") <> gSession.User.Id Then
              xValues = xMessage
            ElseIf Len(xValues.Id) = 0 Then
              xValues.Value("CreateUser\ShortName") = xMessage.Value("Destination")
            End If
          Next
        End If
      End If
      c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xValues)
    ElseIf Len(sDestination) > 0 Then
      c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), sDestination)
    ElseIf xValues IsNot Nothing AndAlso xValues.Valid AndAlso Len(xValues.Value("ThreadMessageId")) > 0 Then
      c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xValues)
    Else
      c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony))
    End If
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.OpenChat")
    Resume Next
  End Sub

  Private Sub Chat_EscapePressed(ByVal sender As Object, ByVal e As EventArgs)
    Dim f As Form = CType(sender, Control).FindForm()
    If f IsNot Nothing Then f.Close()
  End Sub

  '--- settings

  Private Function SettingsFile() As String
    Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), gAppName, "Settings.xml")
  End Function

  ''' <summary>The local machine and user settings: one XML file under ApplicationData\gAppName.</summary>
  Private Sub LoadSettings()
    On Error GoTo eTrap
    If System.IO.File.Exists(SettingsFile()) Then m_Settings = UCClient.UCDatabase.StringToPacket(System.IO.File.ReadAllText(SettingsFile()))
    If m_Settings Is Nothing OrElse Not m_Settings.Valid Then m_Settings = New UCClient.dbPacket("Settings")
    xCombinedSettings = m_Settings.Clone("")
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.LoadSettings")
    Resume Next
  End Sub

  Private Sub SaveSettings()
    On Error GoTo eTrap
    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(SettingsFile()))
    System.IO.File.WriteAllText(SettingsFile(), m_Settings.OuterXml)
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.SaveSettings")
    Resume Next
  End Sub

  ''' <summary>xCombinedSettings: the local settings, with each part of the User settings that the
  ''' signed-in user's server profile (USERPROFILE) holds taken from there.</summary>
  Private Sub CombineSettings()
    On Error GoTo eTrap
    xCombinedSettings = m_Settings.Clone("")
    If gSession.User Is Nothing Then Exit Sub
    Dim xResult As UCClient.dbResult = gSession.dbGet("USERPROFILE", New UCClient.dbFilter("UserId=" & gSession.User.Id))
    If xResult Is Nothing OrElse Not xResult.Success OrElse xResult.FirstEntity Is Nothing Then Exit Sub
    For Each xPart As UCClient.dbPacket In xResult.FirstEntity.SubPacket("Settings").SubPackets
      xCombinedSettings.SubPacket("User\" & xPart.Name, True) = xPart
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.CombineSettings")
    Resume Next
  End Sub

  ''' <summary>A local setting by path, e.g. "User\Hint\Mute" or "Machine\Server".</summary>
  Public Function GetSetting(ByVal sPath As String, ByVal sDefault As String) As String
    If m_Settings Is Nothing Then LoadSettings()
    Return CStr(m_Settings.Value(sPath, sDefault))
  End Function

  Public Sub SaveSetting(ByVal sPath As String, ByVal sValue As String)
    If m_Settings Is Nothing Then LoadSettings()
    m_Settings.Value(sPath) = sValue
    xCombinedSettings.Value(sPath) = sValue
    SaveSettings()
  End Sub

  '--- errors and words

  ''' <summary>Where every error handler of the program reports.</summary>
  Public Sub DealError(ByVal sMessage As String)
    Try
      Console.Error.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss") & "  " & sMessage)
    Catch
    End Try
  End Sub

  Public Function QT(ByVal sText As String, Optional ByVal bMenu As Boolean = False, Optional ByVal p1 As String = "", Optional ByVal p2 As String = "") As String
    Return Translate(sText, bMenu, p1, p2)
  End Function

  ''' <summary>The user's words for a text; "&lt;1&gt;" and "&lt;2&gt;" become p1 and p2.</summary>
  Public Function Translate(ByVal sText As String, Optional ByVal bMenu As Boolean = False, Optional ByVal p1 As String = "", Optional ByVal p2 As String = "") As String
    If Len(sText) = 0 Then Return ""
    Dim s As String = sText
    If gTranslate IsNot Nothing Then s = gTranslate.Translate(sText, bMenu, p1, p2)
    Return Replace(Replace(s, "<1>", p1 & ""), "<2>", p2 & "")
  End Function

  ''' <summary>Translates the captions of a control and everything in it (menus and column
  ''' headers too); what the user types is left alone.</summary>
  Public Sub Translate(ByVal ctl As Control)
    On Error GoTo eTrap
    If ctl Is Nothing Then Exit Sub
    If Not (TypeOf ctl Is TextBoxBase OrElse TypeOf ctl Is ListControl OrElse TypeOf ctl Is UpDownBase) Then
      ctl.Text = Translate(ctl.Text, InStr(ctl.Text, "&") > 0)
    End If
    If TypeOf ctl Is ToolStrip Then TranslateItems(CType(ctl, ToolStrip).Items)
    If TypeOf ctl Is DataGridView Then
      For Each col As DataGridViewColumn In CType(ctl, DataGridView).Columns
        col.HeaderText = Translate(col.HeaderText)
      Next
    End If
    For Each c As Control In ctl.Controls
      Translate(c)
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.Translate")
    Resume Next
  End Sub

  Private Sub TranslateItems(ByVal cItems As ToolStripItemCollection)
    For Each tsi As ToolStripItem In cItems
      If Not TypeOf tsi Is ToolStripTextBox Then tsi.Text = Translate(tsi.Text, InStr(tsi.Text, "&") > 0)
      tsi.ToolTipText = Translate(tsi.ToolTipText)
      If TypeOf tsi Is ToolStripDropDownItem Then TranslateItems(CType(tsi, ToolStripDropDownItem).DropDownItems)
    Next
  End Sub

  '--- values

  ''' <summary>True for "1", "-1", "Y", "Yes", "T", "True", "On", any other non-zero number and
  ''' True; False for everything else, "" and Nothing among them.</summary>
  Public Function IsTrue(ByVal v As Object) As Boolean
    If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
    If TypeOf v Is Boolean Then Return CBool(v)
    Dim s As String = UCase(Trim(v.ToString()))
    Select Case s
      Case "Y", "YES", "T", "TRUE", "ON"
        Return True
    End Select
    Return IsNumeric(s) AndAlso Val(s) <> 0
  End Function

  Public Function IsFalse(ByVal v As Object) As Boolean
    Return Not IsTrue(v)
  End Function

  ''' <summary>Each word capitalised ("ONHOOK" gives "Onhook"); with bSentence only the first
  ''' letter.</summary>
  Public Function Proper(ByVal s As String, Optional ByVal bSentence As Boolean = False) As String
    If Len(s) = 0 Then Return ""
    If bSentence Then Return UCase(Left(s, 1)) & LCase(Mid(s, 2))
    Return StrConv(s, VbStrConv.ProperCase)
  End Function

  ''' <summary>A time of day (TimeSpan) as short time; a date with bDate as "Today", "Yesterday" or
  ''' the long date; any other date as short time today, else short date and time.</summary>
  Public Function NiceDateTime(ByVal d As Object, Optional ByVal bDate As Boolean = False) As String
    If d Is Nothing Then Return ""
    If TypeOf d Is TimeSpan Then Return Date.Today.Add(CType(d, TimeSpan)).ToString("t")
    If Not IsDate(d) Then Return d.ToString()
    Dim dt As Date = CDate(d)
    If bDate Then
      If dt.Date = Date.Today Then Return QT("Today")
      If dt.Date = Date.Today.AddDays(-1) Then Return QT("Yesterday")
      Return dt.ToString("D")
    End If
    If dt.Date = Date.Today Then Return dt.ToString("t")
    Return dt.ToString("g")
  End Function

  ''' <summary>The digits of s; with bStrict False also "+", "*" and "#".</summary>
  Public Function DigitsOnly(ByVal s As String, Optional ByVal bStrict As Boolean = True) As String
    Dim sb As New System.Text.StringBuilder
    For Each ch As Char In s & ""
      If Char.IsDigit(ch) OrElse (Not bStrict AndAlso InStr("+*#", ch) > 0) Then sb.Append(ch)
    Next
    Return sb.ToString()
  End Function

  Public Function GetGuid(Optional ByVal bBraces As Boolean = True) As String
    Return Guid.NewGuid().ToString(If(bBraces, "B", "D"))
  End Function

  ''' <summary>The arguments between an action's brackets, split only at a comma that begins the
  ''' next Name= argument, so a value may hold commas ("Name=Okafor, Tunde").</summary>
  Private Function ActionArguments(ByVal sAction As String) As String()
    Dim sArgs As String = Mid(sAction & "", InStr(sAction & "", "(") + 1)
    If Right(sArgs, 1) = ")" Then sArgs = Left(sArgs, Len(sArgs) - 1)
    Return System.Text.RegularExpressions.Regex.Split(sArgs, ",(?=\s*[\w\\]+=)")
  End Function

  ''' <summary>The value of Name= in an action such as "Dial(Destination=123)" ("" if none).</summary>
  Public Function GetParam(ByVal sCommand As String, ByVal sName As String) As String
    For Each sArg As String In ActionArguments(sCommand)
      Dim iEq As Integer = InStr(sArg, "=")
      If iEq > 0 AndAlso String.Equals(Trim(Left(sArg, iEq - 1)), sName, StringComparison.OrdinalIgnoreCase) Then Return Mid(sArg, iEq + 1)
    Next
    Return ""
  End Function

  Public Function GetDisplayName(ByVal xContact As UCClient.dbPacket) As String
    If xContact Is Nothing Then Return ""
    Dim s As String = xContact.Value("DisplayName")
    If Len(s) = 0 Then s = Trim(xContact.Value("FirstName") & " " & xContact.Value("LastName"))
    If Len(s) = 0 Then s = xContact.Value("Name")
    If Len(s) = 0 Then s = xContact.Value("Company")
    Return s
  End Function

  ''' <summary>A number fit to dial ("" if none): digits with a leading "+", spaces and "-()./"
  ''' dropped, its digit count within User\Dialing\ValidMin..ValidMax and, when
  ''' User\Dialing\ValidStart lists prefixes (comma-separated), starting with one of them.</summary>
  Public Function DialValidTel(ByVal s As String) As String
    Dim sTel As String = ""
    s = Trim(s & "")
    For i As Integer = 1 To Len(s)
      Dim ch As String = Mid(s, i, 1)
      If Char.IsDigit(CChar(ch)) OrElse (ch = "+" AndAlso Len(sTel) = 0) Then
        sTel &= ch
      ElseIf InStr(" -()./", ch) = 0 Then
        Return ""
      End If
    Next
    Dim nDigits As Integer = Len(DigitsOnly(sTel))
    ' The settings dialog saves an empty box as "", which keeps the default.
    Dim sMin As String = xCombinedSettings.Value("User\Dialing\ValidMin") & ""
    Dim sMax As String = xCombinedSettings.Value("User\Dialing\ValidMax") & ""
    If nDigits < Val(If(Len(sMin) = 0, "3", sMin)) Then Return ""
    If nDigits > Val(If(Len(sMax) = 0, "20", sMax)) Then Return ""
    Dim sStart As String = xCombinedSettings.Value("User\Dialing\ValidStart")
    If Len(sStart) = 0 Then Return sTel
    For Each sPrefix As String In Split(sStart, ",")
      If Len(Trim(sPrefix)) > 0 AndAlso sTel.StartsWith(Trim(sPrefix)) Then Return sTel
    Next
    Return ""
  End Function

  Public Function CheckOverlap(ByVal r1 As Rectangle, ByVal r2 As Rectangle) As Boolean
    Return r1.IntersectsWith(r2)
  End Function

  '--- files

  ''' <summary>The file name part of a path.</summary>
  Public Function FileEnd(ByVal sPath As String) As String
    sPath = sPath & ""
    Return Mid(sPath, Math.Max(InStrRev(sPath, "\"), InStrRev(sPath, "/")) + 1)
  End Function

  Public Function Exist(ByVal sFile As String) As Boolean
    Return System.IO.File.Exists(sFile) OrElse System.IO.Directory.Exists(sFile)
  End Function

  ''' <summary>Loads a class from a library file (a device or branding plug-in).</summary>
  Public Function CreateNetObjectFrom(ByVal sAssemblyFile As String, ByVal sClassName As String) As Object
    On Error GoTo eTrap
    Return System.Reflection.Assembly.LoadFrom(sAssemblyFile).CreateInstance(sClassName, True)
eTrap:
    DealError(Err.Description & "  @  Common.CreateNetObjectFrom")
    Return Nothing
  End Function

  ''' <summary>HTML templates of HtmlFile: files in the Html folder beside the program.</summary>
  Public Function GetHtmlFile(ByVal sName As String) As String
    On Error GoTo eTrap
    If Not HtmlExist(sName) Then Return ""
    Return System.IO.File.ReadAllText(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Html", sName))
eTrap:
    DealError(Err.Description & "  @  Common.GetHtmlFile")
    Return ""
  End Function

  Public Function HtmlExist(ByVal sName As String) As Boolean
    Return Len(sName) > 0 AndAlso System.IO.File.Exists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Html", sName))
  End Function

  '--- pictures

  ''' <summary>The picture of an entity in a state: a branded or built-in "Type-State" image if
  ''' there is one, else the stock picture for that kind of state.</summary>
  Public Function EntityPicture(ByVal sEntityType As String, ByVal sState As String, Optional ByVal nSize As Integer = 0) As Image
    Dim sType As String = UCase(sEntityType & "")
    Dim s As String = UCase(sState & "")
    Dim sPicture As String
    Dim oPicture As Image = Resources.GetPicture(Proper(sType) & "-" & Proper(s) & If(nSize = 32, "32", "16"))
    If oPicture IsNot Nothing Then Return oPicture
    Select Case sType
      Case "DIRECTION"
        Select Case s
          Case "I", "IN", "INBOUND" : sPicture = "DirectionIn"
          Case "O", "OUT", "OUTBOUND" : sPicture = "DirectionOut"
          Case "N", "INT", "INTERNAL" : sPicture = "DirectionInt"
          Case "M", "MISSED" : sPicture = "DirectionMissed"
          Case Else : sPicture = ""
        End Select
      Case "FORWARD"
        sPicture = If(IsTrue(s), "ForwardAll16", "ForwardNone16")
      Case "DND"
        sPicture = If(IsTrue(s), "Dnd16", "")
      Case "USERSTATE", "PROFILE"
        Select Case s
          Case "BUSY", "MEETING" : sPicture = "Busy16"
          Case "AWAY", "OUT OF OFFICE" : sPicture = "Away16"
          Case "" : sPicture = ""
          Case Else : sPicture = "Profile16"
        End Select
      Case "CONTACT"
        sPicture = "Contact16"
      Case Else
        Select Case s
          Case "ONHOOK", "IDLE", "AVAILABLE", "ONLINE" : sPicture = "CircleGreen16"
          Case "OFFHOOK", "CONNECTED", "CONFERENCED", "DIALTONE", "DIALING", "BUSY" : sPicture = "CircleRed16"
          Case "RINGING", "HELD", "HELDXFER", "ALERTING" : sPicture = "CircleYellow16"
          Case "MISSING", "OFFLINE" : sPicture = "CircleTrans16"
          Case Else : sPicture = "CircleGrey16"
        End Select
    End Select
    oPicture = Resources.GetPicture(sPicture)
    If oPicture Is Nothing Then oPicture = My.Resources.Blank1
    Return oPicture
  End Function

  ''' <summary>The picture of a peer: its line state, unless it is idle and then the most telling
  ''' of do-not-disturb, forwarding and availability.</summary>
  Public Function PeerPicture(ByVal sType As String, ByVal sState As String, Optional ByVal sUserState As String = "", Optional ByVal sDirectionState As String = "", Optional ByVal sForwardState As String = "", Optional ByVal sDndState As String = "") As Image
    Select Case UCase(sState & "")
      Case "ONHOOK", "IDLE", "AVAILABLE", "ONLINE"
        If IsTrue(sDndState) Then Return EntityPicture("Dnd", sDndState)
        If IsTrue(sForwardState) Then Return EntityPicture("Forward", sForwardState)
        Select Case UCase(sUserState & "")
          Case "BUSY", "AWAY" : Return EntityPicture("UserState", sUserState)
        End Select
    End Select
    Return EntityPicture(sType, sState)
  End Function

  '--- user, contacts and calls

  ''' <summary>Sets the user's availability (and absence text) on every account device.</summary>
  Public Sub SetUserState(ByVal sUserState As String, Optional ByVal sAbsenceText As String = "", Optional ByVal xExtra As Object = Nothing)
    On Error GoTo eTrap
    For Each oDevice As UCClient.Interfaces.IDevice In gAccounts
      oDevice.SetProperty("UserState", UCase(sUserState))
      oDevice.SetProperty("AbsenceText", sAbsenceText)
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.SetUserState")
    Resume Next
  End Sub

  ''' <summary>The contact last seen on a call with this number (Nothing if none).</summary>
  Public Function ContactCacheGet(ByVal sTel As String) As UCClient.dbPacket
    Dim xContact As UCClient.dbPacket = Nothing
    SyncLock m_ContactCache
      m_ContactCache.TryGetValue(DigitsOnly(sTel), xContact)
    End SyncLock
    Return xContact
  End Function

  Public Sub ContactCacheUpdate(ByVal xContact As UCClient.dbPacket)
    If xContact Is Nothing OrElse Not xContact.Valid Then Exit Sub
    Dim sTel As String = DigitsOnly(xContact.Value("Tel"))
    If Len(sTel) = 0 Then Exit Sub
    SyncLock m_ContactCache
      m_ContactCache(sTel) = xContact.Clone("")
    End SyncLock
  End Sub

  ''' <summary>Runs an action string through the tray's action router, with its Name=Value
  ''' arguments as the values.</summary>
  Public Sub DeviceAction(ByVal sAction As String)
    On Error GoTo eTrap
    Dim xValues As New UCClient.dbPacket("Values")
    For Each sArg As String In ActionArguments(sAction)
      If InStr(sArg, "=") > 1 Then xValues.Value(Trim(Left(sArg, InStr(sArg, "=") - 1))) = Mid(sArg, InStr(sArg, "=") + 1)
    Next
    gTrayMenu.RaiseAction(sAction, xValues)
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.DeviceAction")
    Resume Next
  End Sub

  ''' <summary>Runs an event's program (xApp: Application, Parameters) with the call's values put
  ''' in for each %path% of the parameters; no program opens the parameters as a web page.</summary>
  Public Sub DoAppAction(ByVal sAppName As String, ByVal xApp As UCClient.dbPacket, ByVal xConnection As UCClient.dbPacket)
    On Error GoTo eTrap
    Dim sProgram As String = xApp.Value("Application")
    Dim sParams As String = xApp.Value("Parameters") & ""
    For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(sParams, "%([^%]+)%")
      sParams = Replace(sParams, m.Value, If(xConnection Is Nothing, "", CStr(xConnection.Value(m.Groups(1).Value))))
    Next
    If Len(sProgram) = 0 Then
      System.Diagnostics.Process.Start(sParams)
    Else
      System.Diagnostics.Process.Start(sProgram, sParams)
    End If
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.DoAppAction " & sAppName)
    Resume Next
  End Sub

  ''' <summary>The call-event rows each connection of the line has reached: Ringing or Connected.</summary>
  Private m_CallEvents As New Dictionary(Of String, String)

  ''' <summary>Handles the main device's events: runs the User\Events\Applications rows of a call's
  ''' events (Ringing when an incoming call rings, Connected, and when it ends Completed if it was
  ''' connected, Missed if it rang in unanswered) and plays the ringing, waiting and message sounds.</summary>
  Private Sub Device_DeviceEvent(ByVal Packet As UCClient.dbPacket)
    On Error GoTo eTrap
    Dim sWas As String = ""
    Dim sEvent As String = ""
    m_CallEvents.TryGetValue(Packet.Id, sWas)
    Select Case UCase(Packet.Value("Event"))
      Case "CONNECTIONUPDATE"
        If UCase(Packet.Value("State")) = "CONNECTED" AndAlso sWas <> "Connected" Then sEvent = "Connected"
        If UCase(Packet.Value("State")) = "RINGING" AndAlso UCase(Left(Packet.Value("Direction"), 1)) = "I" AndAlso Len(sWas) = 0 Then
          sEvent = "Ringing"
          ' A call ringing while another is connected or held gets the waiting sound.
          PlaySound(If(m_CallEvents.ContainsValue("Connected"), SoundType.Waiting, SoundType.Ringing), "")
        End If
        If Len(sEvent) > 0 Then m_CallEvents(Packet.Id) = sEvent
      Case "CONNECTIONREMOVE"
        sEvent = If(sWas = "Connected", "Completed", If(sWas = "Ringing", "Missed", ""))
        m_CallEvents.Remove(Packet.Id)
      Case "MESSAGEUPDATE"
        If Packet.Value("CreateUser\Id") <> gSession.User.Id Then PlaySound(SoundType.Message, "")
    End Select
    If Len(sEvent) = 0 Then Exit Sub
    For Each xApp As UCClient.dbPacket In xCombinedSettings.SubPacket("User\Events\Applications").SubPackets
      If String.Equals(xApp.Value("Id"), sEvent, StringComparison.OrdinalIgnoreCase) Then DoAppAction(xApp.Value("Text"), xApp, Packet)
    Next
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.Device_DeviceEvent")
    Resume Next
  End Sub

  ''' <summary>Opens the details of a call.</summary>
  Public Sub ShowCall(ByVal sParam As String, ByVal owner As Form)
    On Error GoTo eTrap
    Dim f As New frmCall
    f.Id = sParam
    If owner Is Nothing Then f.Show() Else f.Show(owner)
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.ShowCall")
    Resume Next
  End Sub

  ''' <summary>Plays the recordings of a call.</summary>
  Public Sub PlayRecording(ByVal sParam As String)
    On Error GoTo eTrap
    Dim f As New frmPlayer
    f.PlayCall(sParam)
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.PlayRecording")
    Resume Next
  End Sub

  ''' <summary>Lets the user pick peers: SUCCESS with an Entities packet, or FAILURE.</summary>
  Public Function SelectPeers(ByVal sPeerType As String, ByVal Filter As UCClient.dbFilter, ByVal bAllowMultiple As Boolean) As UCClient.dbResult
    Using f As New frmSelectPeers
      Return f.AttemptSelect(sPeerType, Filter, bAllowMultiple)
    End Using
  End Function

  ''' <summary>The player of the last sound.</summary>
  Private m_Player As AxWMPLib.AxWindowsMediaPlayer

  ''' <summary>Plays a sound file, or the sound the settings give for that kind of sound
  ''' (User\Interface\RingingSound, WaitingSound or MessageSound); a trace line names the file.</summary>
  Public Sub PlaySound(ByVal eType As SoundType, ByVal sFile As String)
    On Error GoTo eTrap
    If Len(sFile) = 0 Then sFile = xCombinedSettings.Value("User\Interface\" & eType.ToString() & "Sound")
    If Not System.IO.File.Exists(sFile) Then Exit Sub
    ' The media player, as the recordings have it (Mono's SoundPlayer spins on without a sound device).
    If m_Player Is Nothing Then m_Player = New AxWMPLib.AxWindowsMediaPlayer
    m_Player.URL = sFile
    m_Player.Ctlcontrols.play()
    System.Diagnostics.Trace.WriteLine("PlaySound " & m_Player.URL)
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  Common.PlaySound")
    Resume Next
  End Sub

  ''' <summary>A known internet application (User\Recording\Applications, Type Internet) for the
  ''' detected page's domain and page, or Nothing.</summary>
  Public Function GetInternetKnown(ByVal xPacket As UCClient.dbPacket) As UCClient.dbPacket
    For Each xApp As UCClient.dbPacket In xCombinedSettings.SubPacket("User\Recording\Applications").SubPackets
      If UCase(xApp.Value("Type")) = "INTERNET" AndAlso String.Equals(xApp.Value("Application"), xPacket.Value("Domain"), StringComparison.OrdinalIgnoreCase) _
         AndAlso String.Equals(xApp.Value("Form"), xPacket.Value("Page"), StringComparison.OrdinalIgnoreCase) Then Return xApp
    Next
    Return Nothing
  End Function

  '--- combo boxes

  ''' <summary>Selects the item (an IdName or a packet) whose Id is vId, "*" the first item; none
  ''' matching selects none.</summary>
  Public Sub SetComboId(ByVal cmb As ComboBox, ByVal vId As Object)
    For i As Integer = 0 To cmb.Items.Count - 1
      If CStr(vId & "") = "*" OrElse String.Equals(CStr(cmb.Items(i).Id & ""), CStr(vId & ""), StringComparison.OrdinalIgnoreCase) Then
        cmb.SelectedIndex = i
        Exit Sub
      End If
    Next
    cmb.SelectedIndex = -1
  End Sub

  Public Function GetComboId(ByVal cmb As ComboBox) As String
    If cmb.SelectedItem Is Nothing Then Return ""
    Return CStr(cmb.SelectedItem.Id & "")
  End Function

End Module
