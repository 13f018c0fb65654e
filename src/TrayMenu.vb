' Builds a tray icon and its context menu from a menu packet, and shows the attached device's call
' state as a coloured icon that blinks for ringing and held calls. Menu clicks, icon clicks and
' balloon clicks become action strings that all pass through RaiseAction, which runs telephony
' verbs on m_Device itself and raises DoAction for everything else. Device events drive the call
' and message preview windows kept in Previews, the recent-calls list saved to Recent.xml, and
' sound muting. Calling the three-argument Initialize attaches the device and the ring timer
' before the menu is built. With only the two-argument form, m_Device stays Nothing and every
' action leaves through DoAction. TrayIcon.Tag carries the pending balloon's payload from ShowHint
' to the balloon handlers.
Imports System.Xml
Imports UCClient
Imports UCClient.Interfaces

Public Class TrayMenu

    Dim m_Caption As String = ""
    WithEvents m_Device As UCClient.Interfaces.IDevice = Nothing
    ''' <summary>
    ''' Upper-case state last passed to ShowTrayIcon. RingTimer_Tick compares it with RINGING and
    ''' HELD to decide whether to blink.
    ''' </summary>
    Dim m_State As String = "UNKNOWN"
    Dim m_UserState As String = "UNKNOWN"
    ''' <summary>
    ''' Set once by the three-argument Initialize. It guards the single RingTimer attachment and
    ''' gates icon updates from device events.
    ''' </summary>
    Dim m_TrayActive As Boolean = False
    ''' <summary>
    ''' Caps both the list saved by RecentCheck and the number of entries mnuTray_Opening shows.
    ''' </summary>
    Dim m_MaxRecents As Integer = 10
    Dim m_RecentFile As String = ""
    ''' <summary>
    ''' Recent contacts, newest first, each with Direction and Start values. Loaded once from
    ''' m_RecentFile and replaced as a whole by RecentCheck and ClearRecent.
    ''' </summary>
    Dim m_xRecent As UCClient.dbPacket = Nothing
    ''' <summary>
    ''' Slot 0 is never used: every loop starts at 1. The array grows by one slot per new preview in
    ''' UpdatePreview.
    ''' </summary>
    Dim Previews(0) As frmPreview

    ''' <summary>
    ''' Stays Nothing until a PROFILE entry is built. SetUserState writes the check marks of all
    ''' three, and ACCOUNTUPDATE checks tsmAway before calling it.
    ''' </summary>
    Dim tsmAvail As ToolStripMenuItem = Nothing
    Dim tsmBusy As ToolStripMenuItem = Nothing
    Dim tsmAway As ToolStripMenuItem = Nothing
    Public SupportPackages As Boolean = False
    ''' <summary>
    ''' Copied into each preview form when UpdatePreview creates it, so a change affects only
    ''' previews created afterwards.
    ''' </summary>
    Public SupportDtmf As Boolean = False
    ''' <summary>
    ''' Gates CONNECTIONUPDATE previews and the MOUSEMOVE refresh in RaiseAction.
    ''' </summary>
    Public PreviewCalls As Boolean = False
    ''' <summary>
    ''' Chooses between a message preview and a NewMessage action for MESSAGEUPDATE events.
    ''' </summary>
    Public PreviewMessages As Boolean = False

    Public WithEvents TrayIcon As New NotifyIcon

    Public Sub New()
        InitializeComponent()
        ' The global reference also serves as the lock object in RemovePreview. A later instance
        ' replaces it.
        gTrayMenu = Me
    End Sub

    Public Sub Initialize(ByVal sCaption As String, ByVal xMenu As UCClient.dbPacket)
        ' Error pattern used throughout: an error jumps to ErrorHandler and is reported through DealError.
        ' Resume Next then carries on with the statement after the one that failed.
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.ShowTray")
        Resume Next
StartProcedure:

        Dim tsmItem As ToolStripItem = Nothing
        Dim tsmRecent As ToolStripMenuItem = Nothing
        Dim xItem As UCClient.dbPacket
        Dim nLast As Integer = -1

        ' SystemEvents events are static and keep this control reachable until TrayMenu_Disposed
        ' removes the handlers. A rebuild (a saved Settings) first drops those of the last call.
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged
        AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        AddHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged

        mnuTray.RightToLeft = gTranslate.RightToLeft

        ' Each call rebuilds the menu from xMenu. The old items are disposed here: left to Mono's
        ' finalizer, the make-call box would lay out the live menu from the finalizer's thread.
        Dim aOld(mnuTray.Items.Count - 1) As ToolStripItem
        ' Items are copied out and the collection cleared before any is disposed, so the loop
        ' never runs over a collection that changes under it.
        mnuTray.Items.CopyTo(aOld, 0)
        mnuTray.Items.Clear()
        For Each tsmOld As ToolStripItem In aOld
            tsmOld.Dispose()
        Next
        For Each xItem In xMenu.SubPackets
            tsmRecent = Nothing
            Select Case UCase(xItem.Value("Type"))
                Case "SEPARATOR"
                    ' Items.Add returns the new index, and the item is read back through it so
                    ' that tsmItem points at it for the Tag assignment below.
                    nLast = mnuTray.Items.Add(New ToolStripSeparator)
                    tsmItem = mnuTray.Items(nLast)
                Case "MAKECALL"
                    nLast = mnuTray.Items.Add(New ToolStripTextBox)
                    tsmItem = mnuTray.Items(nLast)
                    ' A Text value in the packet overrides the default caption. LostFocus below
                    ' replaces the text anyway.
                    tsmItem.Text = xItem.Value("Text", QT("(Make call)"))
                    tsmItem.AutoSize = False
                    tsmItem.Width = 150
                    With CType(tsmItem, ToolStripTextBox)
                        AddHandler .TextBox.Click, AddressOf mnuMakeCall_Click
                        AddHandler .Click, AddressOf mnuMakeCall_ItemClick
                        AddHandler .GotFocus, AddressOf mnuMakeCall_GotFocus
                        AddHandler .KeyPress, AddressOf mnuMakeCall_KeyPress
                        AddHandler .LostFocus, AddressOf mnuMakeCall_LostFocus
                    End With
                    ' Called directly so the box starts with the grey italic placeholder before it
                    ' has ever had focus.
                    mnuMakeCall_LostFocus(tsmItem, Nothing)
                Case "RECENT"
                    ' The submenu is filled on each opening by mnuTray_Opening. The blank label
                    ' only gives the item a drop-down until then.
                    tsmRecent = CType(mnuTray.Items.Add(xItem.Value("Text", QT("Recent")), Resources.GetPicture(xItem.Value("Picture", "Recent16"))), ToolStripMenuItem)
                    tsmRecent.DropDownItems.Add(New ToolStripLabel(""))
                    ' The file is read only on the first build. Later rebuilds keep the in-memory
                    ' list, which RecentCheck may already have changed.
                    If m_xRecent Is Nothing Then
                        m_RecentFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Recent.xml"
                        If IO.File.Exists(m_RecentFile) Then
                            Dim sXml As String = My.Computer.FileSystem.ReadAllText(m_RecentFile)
                            m_xRecent = UCDatabase.StringToPacket(sXml)
                        End If
                        ' A missing file, or one that StringToPacket cannot turn into a non-empty
                        ' packet, leaves an empty Recent list. mnuTray_Opening then shows (No
                        ' items).
                        If m_xRecent Is Nothing OrElse m_xRecent.Count = 0 Then
                            m_xRecent = New dbPacket("Recent")
                        End If
                    End If
                Case "FAVORITE"
                    tsmRecent = CType(mnuTray.Items.Add(xItem.Value("Text", QT("Favorite")), Resources.GetPicture(xItem.Value("Picture", "Favorite16"))), ToolStripMenuItem)
                    tsmRecent.DropDownItems.Add(New ToolStripLabel(""))
                Case "PROFILE"
                    tsmRecent = CType(mnuTray.Items.Add(xItem.Value("Text", QT("Availability")), Resources.GetPicture(xItem.Value("Picture", "Profile16"))), ToolStripMenuItem)

                    ' Each profile item carries its own Action packet. TrayItem_Click routes it to
                    ' the SETPROFILE case of RaiseAction.
                    tsmAvail = CType(tsmRecent.DropDownItems.Add(QT("&Available", True), My.Resources.MailOff32, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAvail.Tag = New UCClient.dbPacket("Item", "Action=SetProfile(Available)")

                    tsmBusy = CType(tsmRecent.DropDownItems.Add(QT("&Meeting", True), My.Resources.Busy16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmBusy.Tag = New UCClient.dbPacket("Item", "Action=SetProfile(Busy)")

                    tsmAway = CType(tsmRecent.DropDownItems.Add(QT("&Out of office", True), My.Resources.Away16, AddressOf TrayItem_Click), ToolStripMenuItem)
                    tsmAway.Tag = New UCClient.dbPacket("Item", "Action=SetProfile(Away)")

                    ' With the three-argument Initialize, m_Device is already set here, so the
                    ' check marks match the device's UserState as soon as the menu exists.
                    If Not m_Device Is Nothing Then
                        SetUserState(m_Device.GetProperty("UserState").ToString)
                    End If

                Case Else
                    ' Text marked Translated is shown as given. Any other text goes through QT
                    ' first.
                    If IsTrue(xItem.Value("Translated")) Then
                        tsmItem = mnuTray.Items.Add(xItem.Value("Text"), Resources.GetPicture(xItem.Value("Picture")))
                    Else
                        tsmItem = mnuTray.Items.Add(QT(xItem.Value("Text")), Resources.GetPicture(xItem.Value("Picture")))
                    End If
                    AddHandler tsmItem.Click, AddressOf TrayItem_Click
            End Select

            ' The RECENT, FAVORITE and PROFILE cases never assign tsmItem. Without this, the
            ' packet would be tagged onto the item built in the previous pass.
            If Not tsmRecent Is Nothing Then
                tsmItem = tsmRecent
            End If

            ' Every top-level item gets its packet as Tag. mnuTray_Opening casts each Tag to
            ' dbPacket and reads Type and Policy from it.
            tsmItem.Tag = xItem
        Next
        m_Caption = sCaption

        TrayIcon.Text = m_Caption
        TrayIcon.ContextMenuStrip = mnuTray
        ' The grey icon holds until a state is shown. The three-argument Initialize replaces it at
        ' once through ShowTrayIcon.
        TrayIcon.Icon = Resources.GetIcon("CircleGrey16")
        TrayIcon.Visible = True
    End Sub

    Private Sub mnuMakeCall_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Click")
        Resume Next
StartProcedure:
        ' The handler is attached to the inner TextBox, so sender is that box. Selecting all its
        ' text, placeholder included, lets the first keystroke replace it.
        sender.Select(0, Len(sender.Text))
    End Sub

    Private Sub mnuMakeCall_ItemClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Under Mono the menu takes Enter from the box and raises the item's Click, not KeyPress.
        If Not TypeOf e Is MouseEventArgs Then mnuMakeCall_KeyPress(sender, New KeyPressEventArgs(vbCr))
    End Sub

    Private Sub mnuMakeCall_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Enter")
        Resume Next
StartProcedure:
        ' Only the style changes here. The placeholder text stays until the Click selection lets
        ' typing overwrite it.
        sender.TextBox.ForeColor = Color.Black
        sender.TextBox.Font = New Font("Segoe UI", 9)
    End Sub

    Private Sub mnuMakeCall_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_KeyPress")
        Resume Next
StartProcedure:
        If e.KeyChar = vbCr Then
            ' The number is used exactly as typed. No case in RaiseAction handles Dial, so it
            ' always reaches the host through DoAction, with the menu item's packet as values.
            RaiseAction("Dial(Destination=" & sender.TextBox.Text & ")", sender.tag)
            mnuTray.Hide()
        End If
    End Sub

    Private Sub mnuMakeCall_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.mnuMakeCall_Enter")
        Resume Next
StartProcedure:
        sender.TextBox.ForeColor = Color.DarkGray
        ' Focus leaving resets the box each time, so a number typed but not sent with Enter is
        ' discarded.
        sender.TextBox.Text = QT("(Enter number to dial)")
        sender.TextBox.Font = New Font("Segoe UI", 9, FontStyle.Italic)
    End Sub

    Private Sub TrayItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.TrayItem_Click")
        Resume Next
StartProcedure:

        ' Each item wired to this handler has a dbPacket Tag: its menu packet, or a packet built
        ' for a profile, recent or (No items) entry. An empty Action is dropped at the top of
        ' RaiseAction.
        Dim xField As dbPacket = sender.tag
        RaiseAction(xField.Value("Action"), xField)
    End Sub

    Public Sub Initialize(ByVal sCaption As String, ByVal xMenu As dbPacket, ByVal Device As UCClient.Interfaces.IDevice)
        'For use within QuickDial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.ShowTray2")
        Resume Next
StartProcedure:

        ' Initialize may run again after a settings change, and the flag keeps RingTimer_Tick from
        ' being attached twice.
        If m_TrayActive = False Then
            m_TrayActive = True
            RingTimer.AttachEvent(New RingTimerClass.TickEventHandler(AddressOf RingTimer_Tick))
        End If
        m_Device = Device
        ' m_Device is assigned first, so the shared Initialize can read UserState for the profile
        ' check marks.
        Initialize(sCaption, xMenu)
        ShowTrayIcon(m_Device.State)
    End Sub

    Public Sub ShowTrayIcon(ByVal sState As String)
        'For use within QuickDial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ UiSession.ShowTrayIcon")
        Resume Next
StartProcedure:

        ' Frees the native handle of the icon about to be replaced. RingTimer_Tick does the same
        ' before each swap.
        If Not TrayIcon.Icon Is Nothing Then
            Win32.DestroyIcon(TrayIcon.Icon.Handle)
        End If

        ' Matching is case-insensitive. Any state not listed, such as an empty one, shows grey.
        ' RINGING and HELD set only the first frame, and RingTimer_Tick then blinks them.
        Select Case UCase(sState)
            Case "HELD"
                TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
            Case "MISSING"
                TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
            Case "OFFHOOK"
                TrayIcon.Icon = Resources.GetIcon("CircleRed16")
            Case "ONHOOK"
                TrayIcon.Icon = Resources.GetIcon("CircleGreen16")
            Case "RINGING"
                TrayIcon.Icon = Resources.GetIcon("CircleRed16")
            Case Else
                TrayIcon.Icon = Resources.GetIcon("CircleGrey16")
        End Select
        m_State = UCase(sState)

        ' The tooltip shows the state only when a caption was given, e.g. "Phone: Ringing" for
        ' caption Phone and state RINGING, after Proper and QT.
        If Len(m_Caption) > 0 Then
            TrayIcon.Text = m_Caption & ": " & QT(Proper(sState))
        End If
        TrayIcon.Visible = True
    End Sub

    Private Sub RingTimer_Tick(ByVal Quarter As Integer)
        'For use within QuickDial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.RingTimer_Tick")
        Resume Next
StartProcedure:

        ' A handle is freed only on quarters where the code below assigns a new icon. Ringing
        ' swaps on quarters 0 and 2, held on every quarter from 0 to 3.
        If Not TrayIcon.Icon Is Nothing AndAlso ((m_State = "RINGING" AndAlso Quarter Mod 2 = 0) OrElse m_State = "HELD") Then
            Win32.DestroyIcon(TrayIcon.Icon.Handle)
        End If

        ' Ringing alternates red and transparent every two quarters. Held alternates yellow and
        ' transparent every quarter, so it blinks twice as fast.
        If m_State = "RINGING" Then
            Select Case Quarter
                Case 0
                    TrayIcon.Icon = Resources.GetIcon("CircleRed16")
                Case 2
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
            End Select
            m_State = "RINGING"
        ElseIf m_State = "HELD" Then
            Select Case Quarter
                Case 0
                    TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
                Case 1
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
                Case 2
                    TrayIcon.Icon = Resources.GetIcon("CircleYellow16")
                Case 3
                    TrayIcon.Icon = Resources.GetIcon("CircleTrans16")
            End Select
        End If
    End Sub

    Private Sub TrayIcon_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.MouseClick
        'For use within QuickDial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.TrayIcon_Click")
        Resume Next
StartProcedure:
        ' The right button opens the menu, which is no click on the icon.
        If CType(e, MouseEventArgs).Button <> MouseButtons.Left Then Exit Sub

        RaiseAction("Click", New dbPacket)
    End Sub

    Private Sub TrayIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.DoubleClick
        'For use within QuickDial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.TrayIcon_DoubleClick")
        Resume Next
StartProcedure:

        RaiseAction("DoubleClick", New dbPacket)
    End Sub

    Private Sub TrayIcon_BalloonTipClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.BalloonTipClicked
        'MUST be within Quickdial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ modInterface.TrayIcon_BalloonTipClicked")
        Resume Next
StartProcedure:

        If Len(TrayIcon.Tag) > 0 Then
            ' A tag "Dial(<n>)" sends <n> to MakeCall through gDevice. Any other tag is raised as
            ' an action. The tag is cleared afterwards, so it is used once.
            If UCase(Microsoft.VisualBasic.Left(TrayIcon.Tag, 5)) = "DIAL(" Then
                ' Mid drops the five-character prefix and the last character. For tag "Dial(42)",
                ' length 8, it takes 2 characters from position 6, giving "42". A hint tag
                ' starting with # is raised as an action instead.
                CType(gDevice, IDeviceTelephony).MakeCall(Mid(TrayIcon.Tag, 6, Len(TrayIcon.Tag) - 6))
            Else
                RaiseAction(TrayIcon.Tag, New dbPacket)
            End If
        End If

        TrayIcon.Tag = ""
    End Sub

    Private Sub TrayIcon_BalloonTipClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrayIcon.BalloonTipClosed
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ modInterface.TrayIcon_BalloonTipClosed")
        Resume Next
StartProcedure:

        ' Appending a space lets Left work even when the Tag is Nothing. Only tags set by ShowHint
        ' start with #.
        If Microsoft.VisualBasic.Left(CStr(TrayIcon.Tag & " "), 1) = "#" Then
            If Len(TrayIcon.Tag) > 0 Then
                ' For tag "#MuteSound" this stores 1 under User\Hint\MuteSound, which makes later
                ' ShowHint calls for that hint return False without showing it.
                Common.SaveSetting("User\Hint\" & Mid(TrayIcon.Tag, 2), "1")
            End If
        End If
        ' A balloon shown later without a tag must not dial or raise this one's.
        TrayIcon.Tag = ""
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal Packet As UCClient.dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.m_Device_DeviceEvent")
        Resume Next
StartProcedure:

        ' Event names match in any case. Unknown events are ignored.
        Select Case UCase(Packet.Value("Event"))
            Case "CONNECTIONUPDATE"
                If Not PreviewCalls Then
                    Exit Sub
                End If

                UpdatePreview(Packet.Id, "CONNECTION", Packet)

            Case "CONNECTIONREMOVE"
                ' RecentCheck checks for a missing or invalid packet itself. The contact cache
                ' update below needs the guard.
                RecentCheck(Packet)

                If Not Packet Is Nothing Then
                    ContactCacheUpdate(Packet.SubPacket("Call\CallerContact"))
                    ContactCacheUpdate(Packet.SubPacket("Call\CalledContact"))
                End If

                ' Packet.Id is read here with no null check. If Packet is Nothing, the error goes
                ' to DealError and Resume Next carries on.
                RemovePreview(Packet.Id)

            Case "STATEUPDATE"
                If m_TrayActive Then
                    ShowTrayIcon(m_Device.State)
                End If

                ' Unlike ShowTrayIcon, the state is compared as is, so only exact upper-case
                ' values change muting. HELD and other states leave the current mute in place, and
                ' MuteSound ignores repeats.
                Select Case m_Device.State
                    Case "OFFHOOK", "RINGING"

                        MuteSound(True)

                    Case "ONHOOK"

                        MuteSound(False)

                End Select

            Case "ACCOUNTUPDATE"
                ' The empty branch skips devices whose menu has no PROFILE entry, since
                ' SetUserState would write to items that do not exist.
                If tsmAway Is Nothing Then
                ElseIf Len(Packet.Value("UserState")) > 0 Then
                    If m_UserState <> Packet.Value("UserState") Then
                        SetUserState(Packet.Value("UserState"))
                    End If
                End If
                If m_TrayActive Then
                    ShowTrayIcon(m_Device.State)
                End If

            Case "MESSAGEUPDATE"
                ' The last 36 characters of ThreadMessageId, wrapped in commas, must match a whole
                ' entry of the comma-delimited m_ActiveThreads, ignoring case. Messages of listed
                ' threads raise neither a preview nor an action.
                If InStr(m_ActiveThreads, "," & Microsoft.VisualBasic.Right(Packet.Value("ThreadMessageId"), 36) & ",", CompareMethod.Text) > 0 Then Exit Sub
                If PreviewMessages Then
                    UpdatePreview(Packet.Id, "MESSAGE", Packet)
                Else
                    RaiseAction("NewMessage", Packet)
                End If

            Case "MESSAGEREMOVE"
                RemovePreview(Packet.Id)

        End Select
    End Sub

    Public Sub SetUserState(ByVal sUserState As String)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.SetUserState")
        Resume Next
StartProcedure:
        ' Called from device events on other threads, this re-queues itself on the UI thread with
        ' BeginInvoke. The check marks change after this call has returned.
        If Not Me.ParentForm Is Nothing AndAlso Me.ParentForm.InvokeRequired Then
            Me.ParentForm.BeginInvoke(New Delegate_SetUserState(AddressOf SetUserState), sUserState)
            Exit Sub
        End If

        m_UserState = sUserState
        ' Only the exact strings BUSY and AWAY check their items. Any other value, lower-case or
        ' empty included, leaves Available as the single checked item.
        tsmBusy.CheckState = IIf(m_UserState = "BUSY", CheckState.Checked, CheckState.Unchecked)
        tsmAway.CheckState = IIf(m_UserState = "AWAY", CheckState.Checked, CheckState.Unchecked)
        tsmAvail.CheckState = IIf(tsmBusy.CheckState = CheckState.Checked Or tsmAway.CheckState = CheckState.Checked, CheckState.Unchecked, CheckState.Checked)
    End Sub

    Private Sub RecentCheck(ByVal xConnPacket As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.RecentCheck")
        Resume Next
StartProcedure:

        Dim xContact As UCClient.dbPacket = Nothing
        Dim xRecent As UCClient.dbPacket = New dbPacket("Recent")
        Dim xItem As UCClient.dbPacket
        Dim sTel As String
        Dim nCount As Integer = 0

        If xConnPacket Is Nothing OrElse Not xConnPacket.Valid() Then Exit Sub
        Select Case Microsoft.VisualBasic.Left(xConnPacket.Value("Direction"), 1)
            Case "I"
                xContact = xConnPacket.SubPacket("Call\CallerContact")
            Case "O"
                xContact = xConnPacket.SubPacket("Call\CalledContact")
            Case Else
                Exit Sub
        End Select
        If xContact Is Nothing OrElse Not xContact.Valid Then Exit Sub
        sTel = xContact.Value("Tel")

        ' m_RecentFile is set only when Initialize built a RECENT item. Without one, calls are not
        ' recorded at all.
        If Len(m_RecentFile) > 0 Then
            xContact.Value("Direction") = Microsoft.VisualBasic.Left(xConnPacket.Value("Direction"), 1)
            xContact.Value("Start") = Now
            ' The new call always goes first. Older entries follow in their order, minus those
            ' with the same Tel, so redialled numbers move to the top rather than repeat.
            xRecent.Append(xContact.Clone(""))
            nCount += 1

            If Not m_xRecent Is Nothing Then
                For Each xItem In m_xRecent.SubPackets
                    If xItem.Value("Tel") <> sTel Then
                        xRecent.Append(xItem)
                        nCount += 1
                    End If
                    ' The count includes the new entry. With the limit of 10 and eleven old
                    ' entries, none sharing the Tel, the new list holds the new call and the first
                    ' nine old ones.
                    If nCount >= m_MaxRecents Then
                        Exit For
                    End If
                Next
            End If

            m_xRecent = xRecent
            ' The whole list is rewritten on each finished call. mnuTray_Opening rereads
            ' m_xRecent, not the file, when it builds the menu.
            My.Computer.FileSystem.WriteAllText(m_RecentFile, m_xRecent.OuterXml, False)
        End If
    End Sub

    Public Sub ClearRecent()
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.RecentClear")
        Resume Next
StartProcedure:

        ' The next menu opening then shows only (No items), because mnuTray_Opening reads
        ' m_xRecent.
        m_xRecent = New dbPacket("Recent")
        My.Computer.FileSystem.WriteAllText(m_RecentFile, m_xRecent.OuterXml, False)
    End Sub

    Private Sub TrayMenu_Disposed() Handles Me.Disposed
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ TrayMenu.UiSession_Disposed")
        Resume Next
StartProcedure:

        ' The icon is hidden only when it was activated through the three-argument Initialize.
        If m_TrayActive Then
            TrayIcon.Visible = False
        End If
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanging, AddressOf DisplaySessionOrPowerChanged
        RemoveHandler Microsoft.Win32.SystemEvents.SessionSwitch, AddressOf DisplaySessionOrPowerChanged
        ' The menu is no child control of the tray (nothing else disposes it) and goes with it.
        mnuTray.Dispose()
    End Sub

    Public Sub UpdatePreview(ByVal sId As String, ByVal sEntityType As String, ByVal Packet As UCClient.dbPacket)
        ' Handle Trayicon Popup windows
        Dim nSlot As Integer
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.UpdatePreview")
        Resume Next
StartProcedure:

        ' Invoke waits for the UI thread, so the preview exists by the time a device-event caller
        ' continues. RemovePreview only queues its work.
        If Me.InvokeRequired Then
            Me.Invoke(New Delegate_UpdatePreview(AddressOf UpdatePreview), sId, sEntityType, Packet)
            Exit Sub
        End If
        Dim nCount As Integer
        Dim nPreviewLeft As Integer
        Dim nPreviewTop As Integer
        Dim wkPreview As frmPreview = Nothing
        Dim xPreview As frmPreview

        If Packet Is Nothing Then
            Exit Sub
        End If

        ' Look for an existing preview

        For nCount = 1 To UBound(Previews)
            ' Only a form that is already disposed frees its slot for reuse, and the first such
            ' slot wins. Slots left Nothing by RemovePreview are passed over, so the array can
            ' keep growing.
            If Previews(nCount) Is Nothing Then
            ElseIf Previews(nCount).Disposing Then
            ElseIf Previews(nCount).IsDisposed Then
                If nSlot = 0 Then
                    nSlot = nCount
                End If
                Previews(nCount) = Nothing
            ElseIf Previews(nCount).Tag = sId Then
                wkPreview = Previews(nCount)
                Exit For
            End If
        Next

        If wkPreview Is Nothing Then

            ' Create a new preview

            wkPreview = New frmPreview
            wkPreview.SupportDtmf = SupportDtmf

            If nSlot > 0 Then
                nCount = nSlot
            Else
                ' After a loop that ran to its end, nCount is UBound + 1. At the start, with
                ' UBound 0, the loop body never runs, nCount is 1, and the array grows to slot 1.
                ReDim Preserve Previews(nCount)
            End If

            ' The first try sits 30 pixels in from the bottom-right corner of the primary screen's
            ' working area.
            nPreviewTop = Screen.PrimaryScreen.WorkingArea.Bottom - wkPreview.Height - 30
            nPreviewLeft = Screen.PrimaryScreen.WorkingArea.Right - wkPreview.Width - 30

            While nPreviewTop > 0

                For Each xPreview In Previews

                    If xPreview Is Nothing Then

                    ElseIf xPreview.Disposing Then

                    ElseIf xPreview Is wkPreview Then

                    Else
                        ' Any overlap moves the candidate up by one preview height plus 30 and
                        ' restarts the check against all previews. With a bottom of 1040 and a
                        ' height of 200, the tries are at 810, 580, 350 and 120. Once the top is 0
                        ' or less, the last position is kept even if it overlaps.
                        If CheckOverlap(New Rectangle(xPreview.Left, xPreview.Top, xPreview.Width, xPreview.Height), New Rectangle(nPreviewLeft, nPreviewTop, wkPreview.Width, wkPreview.Height)) Then
                            nPreviewTop -= wkPreview.Height + 30
                            Continue While
                        End If
                    End If
                Next
                Exit While
            End While

            ' Tag holds the id that UpdatePreview and RemovePreview later match against sId.
            Previews(nCount) = wkPreview
            wkPreview.Tag = sId
            wkPreview.oTrayMenu = Me
            wkPreview.Initialize(New Point(nPreviewLeft, nPreviewTop))

        End If

        ' The caller's packet is marked before rendering, for new and existing previews alike.
        Packet.Value("Preview") = "1"
        wkPreview.Render(sEntityType, Packet)
    End Sub

    Public Delegate Sub Delegate_RaiseAction(ByVal sCommand As String, ByVal xValues As UCClient.dbPacket)
    Public Event DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)

    Friend Sub RaiseAction(ByVal sCommand As String, ByVal xValues As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.RaiseAction")
        Resume Next
StartProcedure:
        ' The action is re-queued on the UI thread when it is raised from another thread, so it
        ' runs later and in order with other queued UI work.
        If Not Me.ParentForm Is Nothing AndAlso Me.ParentForm.InvokeRequired Then
            Me.ParentForm.BeginInvoke(New Delegate_RaiseAction(AddressOf RaiseAction), sCommand, xValues)
            Exit Sub
        End If
        If Len(sCommand) = 0 Then Exit Sub

        Dim retval As UCClient.dbResult
        Dim sAction As String
        Dim sId As String
        Dim sHeldConnId As String
        Dim xItem As UCClient.dbPacket

        If m_Device Is Nothing Then
            ' Without a device, nothing is parsed here, and semicolons are replaced before the
            ' command goes to the host.
            RaiseEvent DoAction(Replace(sCommand, ";", "~~"), xValues)
            Exit Sub
        Else
            sAction = sCommand
            ' Only the first id of a comma-separated ConnectionId list is used.
            sId = GetParam(sCommand, "ConnectionId")
            sId = Microsoft.VisualBasic.Left(sId, InStr(sId & ",", ",") - 1)
            ' For "SetProfile(Busy)", the text after the first "(" is "Busy)". Having no comma,
            ' all of it stays, and the SETPROFILE case strips the ")". For
            ' "Custom(Notepad,ConnectionId=12)", the name stops at the comma, giving "Notepad".
            ' For "Click", with no "(", the name is empty and the action is the whole string.
            Dim sAppName As String = Mid(sAction, InStr(sAction & "(", "(") + 1)
            sAppName = Microsoft.VisualBasic.Left(sAppName, InStr(sAppName & ",", ",") - 1)
            sAction = Microsoft.VisualBasic.Left(sAction, InStr(sAction & "(", "(") - 1)
            sHeldConnId = GetParam(sCommand, "HeldConnectionId")

            Select Case UCase(sAction)
                Case "CUSTOM"

                    ' The named application must exist under User\Events\Applications in the
                    ' combined settings. Otherwise the action does nothing.
                    xItem = xCombinedSettings.SubPacket("User\Events\Applications\" & Replace(sAppName, ")", ""))
                    If xItem Is Nothing OrElse Not xItem.Valid Then
                        Exit Sub
                    Else
                        DoAppAction(xItem.Value("Text"), xItem, CType(m_Device, UCClient.Device).GetConnection(sId))
                    End If

                Case "DEVICEACTION"

                    ' An unknown or missing DeviceId falls back to the global device.
                    Dim oDevice As Object = AccountManagementGlobal.GetDevice(GetParam(sCommand, "DeviceId"))
                    If oDevice Is Nothing Then
                        oDevice = gDevice
                    End If
                    retval = oDevice.DoAction(GetParam(sCommand, "Action"), GetParam(sCommand, "ContactId"), xValues)

                Case "MULTIACTION"

                    ' xValues must be a packet here, since the two parameters are written into it
                    ' before the host gets it.
                    xValues.Value("DeviceId") = GetParam(sCommand, "DeviceId")
                    xValues.Value("Tel") = GetParam(sCommand, "Tel")
                    RaiseEvent DoAction(sCommand, xValues)

                Case "ANSWER"

                    CType(m_Device, IDeviceTelephony).Answer(sId)

                Case "HANGUP"

                    CType(m_Device, IDeviceTelephony).Hangup(sId)

                Case "HOLD"

                    CType(m_Device, IDeviceTelephony).Hold(sId)

                Case "UNHOLD"

                    CType(m_Device, IDeviceTelephony).Unhold(sId)

                Case "COMPLETE"

                    CType(m_Device, IDeviceTelephony).TransferComplete(sHeldConnId, sId)

                Case "CANCEL"

                    CType(m_Device, IDeviceTelephony).TransferCancel(sHeldConnId, sId)

                Case "CONFERENCE"

                    CType(m_Device, IDeviceTelephony).ConferenceComplete(sHeldConnId, sId)

                ' The three availability menu items arrive here with Available, Busy or Away. The
                ' menu's check marks change only when the device later reports the new UserState
                ' through ACCOUNTUPDATE.
                Case "SETPROFILE"

                    FenviLor.SetUserState(Replace(sAppName, ")", ""))

                Case "MOUSEMOVE"

                    If Not PreviewCalls Then
                        Exit Sub
                    ElseIf m_Device Is Nothing Then
                        Exit Sub
                    Else
                        ' Each current connection on the device is passed to UpdatePreview, which
                        ' creates a preview or re-renders an existing one. Hovering the icon
                        ' therefore brings back previews for calls still in progress.
                        For Each xItem In CType(CType(m_Device, IDeviceTelephony).GetProperty("Connections"), dbPacket).SubPackets
                            UpdatePreview(xItem.Id, "Connection", xItem)
                        Next
                    End If

                Case Else
                    RaiseEvent DoAction(sCommand, xValues)
            End Select
        End If
    End Sub

    Private Delegate Sub Delegate_RemovePreview(ByVal sId As String)
    Private Delegate Sub Delegate_UpdatePreview(ByVal sId As String, ByVal sEntityType As String, ByVal Packet As UCClient.dbPacket)

    Public Sub RemovePreview(ByVal sId As String)
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  TrayMenu.RemovePreview")
        Resume Next
StartProcedure:

        ' BeginInvoke queues the removal and returns at once.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_RemovePreview(AddressOf RemovePreview), sId)
            Exit Sub
        End If
        If Len(sId) = 0 Then Exit Sub

        Dim nIndex As Integer
        ' Every preview whose Tag matches is closed and its slot set to Nothing. A disposing form
        ' is skipped and its slot kept.
        SyncLock gTrayMenu
            For nIndex = 1 To UBound(Previews)
                If Previews(nIndex) Is Nothing Then
                ElseIf Previews(nIndex).Disposing Then

                ElseIf Previews(nIndex).Tag = sId Then
                    Previews(nIndex).ForceClose()
                    Previews(nIndex) = Nothing
                End If
            Next
        End SyncLock
    End Sub

    Public Delegate Sub Delegate_SetUserState(ByVal sUserState As String)

    Private Sub mnuTray_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuTray.Opening
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ TrayMenu.mnuTray_Opening")
        Resume Next
StartProcedure:

        Dim nCount As Integer
        Dim tsmItem As ToolStripItem
        Dim xField As dbPacket
        Dim tsmNew As ToolStripItem
        Dim xEntry As dbPacket
        Dim cDropDown As ToolStripItemCollection

        For Each tsmItem In mnuTray.Items
            xField = Nothing
            xField = CType(tsmItem.Tag, dbPacket)
            ' An item with a Policy value is shown only when the session grants that policy. This
            ' is checked again on every opening.
            If xField.HasValue("Policy") Then
                tsmItem.Visible = gSession.HasPolicy(xField.Value("Policy"))
            End If

            Select Case UCase(xField.Value("Type"))
                Case "RECENT"
                    cDropDown = CType(tsmItem, ToolStripMenuItem).DropDownItems
                    cDropDown.Clear()
                    nCount = 0
                    For Each xEntry In m_xRecent.SubPackets
                        ' Each entry shows NiceTel, or Tel when that is missing, followed by
                        ' DisplayName, or Name. Clicking it raises Dial with the plain Tel, which
                        ' reaches the host through DoAction.
                        tsmNew = cDropDown.Add(xEntry.Value("NiceTel", xEntry.Value("Tel")) & "  " & xEntry.Value("DisplayName", xEntry.Value("Name")), Nothing, AddressOf TrayItem_Click)
                        tsmNew.Tag = New dbPacket("Item", "Action=Dial(" & xEntry.Value("Tel") & ")")
                        nCount += 1
                        If nCount >= m_MaxRecents Then Exit For
                    Next
                    If nCount = 0 Then
                        ' The placeholder has an empty Action, so clicking it does nothing in
                        ' RaiseAction.
                        tsmNew = cDropDown.Add(QT("(No items)"), Nothing, AddressOf TrayItem_Click)
                        tsmNew.Tag = New dbPacket("Item")
                    End If
            End Select

        Next
    End Sub

    Public Function ShowHint(ByVal sHint As String, ByVal sText As String) As Boolean
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ modInterface.TrayHint")
        Resume Next
StartProcedure:

        ' An empty hint name always shows the balloon. A named hint shows only while its User\Hint
        ' setting passes IsFalse, so it stops once BalloonTipClosed has stored 1.
        If Len(sHint) = 0 OrElse IsFalse(Common.GetSetting("User\Hint\" & sHint, "")) Then
            ' Showing closes the balloon before (BalloonTipClosed clears the tag), so the tag follows.
            TrayIcon.ShowBalloonTip(5000, m_Caption, sText, ToolTipIcon.Info)
            TrayIcon.Tag = "#" & sHint
            ShowHint = True
            Exit Function
        End If

        ShowHint = False
    End Function

    Friend Sub MuteSound(ByVal bMute As Boolean)
        'MUST be within Quickdial
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & " @ basInterface.MuteSound")
        Resume Next
StartProcedure:

        Dim nWaveVol As Integer = 0
        ' Static locals keep their values across calls. -2 marks that no volume has been saved
        ' yet, so unmuting then leaves the volume alone.
        Static nSavedVol As Integer = -2
        Static bMuted As Boolean = False

        ' Muting happens only when the SoundMute setting is not false.
        If IsFalse(xCombinedSettings.Value("User\Interface\SoundMute")) Then Exit Sub

        ' Repeated requests in the same direction are ignored. RINGING followed by OFFHOOK mutes
        ' only once, and the toggle below is never sent twice in a row.
        If bMuted = bMute Then Exit Sub
        bMuted = bMute

        If bMute Then
            Win32.waveOutGetVolume(0, nWaveVol)
            ' A volume of zero is not saved, so the last nonzero value is kept. If no nonzero
            ' value was ever read, the volume is not restored on unmute.
            If nWaveVol Then
                nSavedVol = nWaveVol
            End If

            gfrmDial.SendMute()

            Win32.waveOutSetVolume(0, 0)

            ShowHint("MuteSound", QT("The sound has been muted while the phone is in use. It will be restored when the phone is idle."))
        Else
            Win32.waveOutGetVolume(0, nWaveVol)
            If nSavedVol <> -2 Then
                Win32.waveOutSetVolume(0, nSavedVol)
            End If
            ' The mute toggle sent above is undone whatever volume was saved.
            gfrmDial.SendMute()
        End If
    End Sub

    Public Sub DisplaySessionOrPowerChanged(ByVal sender As Object, ByVal e As EventArgs)
        'Responds to SessionSwitch event, triggered by SwitchUser, LockWorkstation, WindowsKey^L, etc
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  FenviLor.DisplaySessionOrPowerChanged")
        Resume Next
StartProcedure:

        Dim nCount As Integer

        For nCount = 1 To UBound(Previews)
            If Previews(nCount) Is Nothing Then
            ElseIf Previews(nCount).Disposing Then
            ElseIf Previews(nCount).IsDisposed Then
            Else
                ' Live previews are redrawn after a display, power or session change. Empty,
                ' disposing and disposed slots are skipped.
                Previews(nCount).Refresh()
            End If
        Next
    End Sub

    Private Sub TrayIcon_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TrayIcon.MouseMove
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        DealError(Err.Description & "  @  FenviLor.TrayIcon_MouseMove")
        Resume Next
StartProcedure:

        ' The static keeps its value across calls. It starts at the default Date, so the first
        ' move always passes.
        Static LastMessage As Date

        ' Moves within about a second of the last raised one are dropped. This keeps MOUSEMOVE
        ' from re-rendering every preview on each mouse message.
        If DateDiff(DateInterval.Second, LastMessage, Now) <= 1 Then
            Exit Sub
        End If
        LastMessage = Now

        RaiseAction("MouseMove", Nothing)
    End Sub

End Class
