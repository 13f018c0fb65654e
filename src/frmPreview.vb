' Shows a small topmost popup that previews a call or a message and fades out on a timer.
' Initialize creates the window off-screen, shows it without taking focus and moves it into place.
' Its Show call raises Load, which fills the button slots, so Initialize must run before Render.
' Render fills the panel for the entity type and starts the fade through SetTimer; FadeTimer_Tick
' then lowers opacity until the form closes, unless Permanent holds it at its resting level.
' Clicks pass command strings kept in control Tags to oTrayMenu.RaiseAction, and dismissals call
' oTrayMenu.RemovePreview with the form's Tag.
Imports UCClient

Friend Class frmPreview
    Friend oTrayMenu As TrayMenu
    ''' <summary>
    ''' When True, FadeTimer_Tick pulls the panel back to its resting opacity instead of letting it
    ''' fade to zero and close.
    ''' </summary>
    Public Permanent As Boolean
    Public SupportDtmf As Boolean
    ''' <summary>
    ''' Declared with upper bound 8, so indices 0 to 8 exist; only slots 1 to 8 are filled in Load
    ''' and used by Render, and slot 0 stays empty.
    ''' </summary>
    Public btnActions(8) As ctlButton
    ''' <summary>
    ''' Translated once when the form is built, and used when a contact has neither DisplayName nor
    ''' Name.
    ''' </summary>
    Private trUnknown As String = QT("Unknown")
    ''' <summary>
    ''' For calls this is the remote party, and for messages it is the whole message packet; it is
    ''' sent with button, name and panel clicks.
    ''' </summary>
    Private m_xContact As dbPacket = Nothing
    Private m_xLocal As dbPacket = Nothing

    ''' <summary>
    ''' Current fade level. It starts at 0, so the first SetTimer(0) from Render raises it to the
    ''' resting level.
    ''' </summary>
    Private m_Opacity As Double = 0
    ''' <summary>
    ''' Starting opacity and resting opacity; Initialize sets both to 1 when gNoTransparency is set,
    ''' which turns fading off visually.
    ''' </summary>
    Private m_Opacity60 As Double = 0.6
    Private m_Opacity80 As Double = 0.8
    ''' <summary>
    ''' Upper-cased entity type from the last Render; btnActions_Click uses it to treat message
    ''' panels differently.
    ''' </summary>
    Private m_Type As String = ""

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Delegate Sub Delegate_ForceClose()
    Private Delegate Sub Delegate_Initialize(ByVal pPosition As Point)
    Public Sub Initialize(ByVal pPosition As Point)
        '------------------------------------------------------------
        'Description:   Initialize the form.
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        ' Any runtime error jumps to ErrorHandler and is logged. Resume Next then carries on at the
        ' following statement, so one failed step does not stop the rest.
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ frmPreview.Initialize")
        Resume Next
StartProcedure:

        ' BeginInvoke queues the call on the UI thread and returns at once, so a caller on another
        ' thread goes on before the form is set up.
        If Me.InvokeRequired Then Me.BeginInvoke(New Delegate_Initialize(AddressOf Initialize), New Object() {pPosition}) : Exit Sub

        ' Showing and hiding far off-screen forces the window handle and Load to exist, with no
        ' visible flash, before the Win32 calls below use Me.Handle.
        Me.Location = New Point(-10000, -10000)
        Me.Show()
        Me.Hide()
        If gNoTransparency Then
            m_Opacity60 = 1
            m_Opacity80 = 1
        Else
            m_Opacity60 = 0.6
            m_Opacity80 = 0.8
        End If
        Me.Opacity = m_Opacity60
        ' Shows the window without activating it and makes it topmost without moving or resizing
        ' it, so the popup does not take focus from the user's current window.
        Win32.ShowWindow(Me.Handle, Win32.SW_SHOWNOACTIVATE)
        Win32.SetWindowPos(Me.Handle, Win32.HWND_TOPMOST, 0, 0, 0, 0, Win32.SWP_NOSIZE Or Win32.SWP_NOMOVE Or Win32.SWP_NOACTIVATE)
        ' The real position is applied only after the window is on top, so the panel first appears
        ' where it belongs.
        Me.Location = pPosition
    End Sub

    Private Delegate Sub Delegate_Render(ByVal sEntityType As String, ByVal xValues As dbPacket)
    Public Sub Render(ByVal sEntityType As String, ByVal xValues As dbPacket)
        '------------------------------------------------------------
        'Description:   Loads the preview from the Values
        '------------------------------------------------------------
        'Inputs:        sEntityType     The entity type
        '               xValues         The values of this entity type
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.Render")
        Resume Next
StartProcedure:

        ' Same marshalling as Initialize: the render runs later on the UI thread.
        If Me.InvokeRequired Then Me.BeginInvoke(New Delegate_Render(AddressOf Render), New Object() {sEntityType, xValues}) : Exit Sub

        Dim xAction As dbPacket
        Dim iAction As Integer = 1
        Dim xActions As dbPacket = xValues.SubPacket("Actions", True).Clone("")
        Dim bNoActions As Boolean = True
        Dim xData As dbPacket
        Dim xApplication As dbPacket
        Dim i As Integer
        Dim sName As String
        Dim sLocal As String
        Dim sRemote As String
        Dim sHeldId As String


        If xValues Is Nothing Then Exit Sub

        ' Zero means the configured fade delay: SetTimer raises opacity to the resting level and
        ' restarts the timer, so each new render postpones the fade.
        SetTimer(0)

        Win32.ShowWindow(Me.Handle, Win32.SW_SHOWNOACTIVATE)
        Win32.SetWindowPos(Me.Handle, Win32.HWND_TOPMOST, 0, 0, 0, 0, Win32.SWP_NOSIZE Or Win32.SWP_NOMOVE Or Win32.SWP_NOACTIVATE)

        m_Type = UCase(sEntityType)

        Select Case UCase(sEntityType)
            Case "CONNECTION"

                sLocal = ""
                sRemote = ""
                sHeldId = xValues.Value("HeldConnectionId")

                pnlCall.Tag = "ShowCall(" & xValues.Id & ")"
                calContactName.Tag = pnlCall.Tag
                calContactTel.Tag = pnlCall.Tag

                ' Only Direction "I" counts as incoming. Any other value, including empty, treats
                ' the called party as the remote contact.
                Select Case UCase(xValues.Value("Direction"))
                    Case "I"
                        m_xContact = xValues.SubPacket("Call\CallerContact")
                        m_xLocal = xValues.SubPacket("Call\CalledContact")
                    Case Else
                        m_xContact = xValues.SubPacket("Call\CalledContact")
                        m_xLocal = xValues.SubPacket("Call\CallerContact")
                End Select
                ' The caption shows the state in proper case and translated, and falls back to
                ' "Unknown" when State is absent.
                Caption.Text = QT("Call") & ": " & QT(Common.Proper(xValues.Value("State", "Unknown")))

                ' Multi-line names are flattened to one line: "A" CR LF "B" becomes "A, B",
                ' because CR turns into ", " and LF is dropped.
                calContactName.Text = Replace(Replace(m_xContact.Value("DisplayName", m_xContact.Value("Name", trUnknown)), vbCr, ", "), vbLf, "")
                calContactTel.Text = m_xContact.Value("DisplayTel", "")

                ' During dial tone there is no remote party yet, so the prompt replaces the name
                ' and any picture is cleared.
                If xValues.Value("State") = "DIALTONE" Then
                    calContactName.Text = QT("Please dial") & " ..."
                    calContactTel.Text = ""
                    calPicture.Image = Nothing
                    calPicture.Tag = ""
                ElseIf m_xContact.HasValue("Photo") Then
                    ' The photo reloads only when its value differs from the one cached in the
                    ' Tag, so repeated renders of the same call skip GetPicture.
                    If calPicture.Tag <> m_xContact.Value("Photo") Then
                        calPicture.Left = Me.Width - 52
                        calPicture.Size = New Size(48, 48)
                        calPicture.Image = gDevice.GetPicture("Photo", m_xContact.Value("Photo"))
                        If calPicture.Image IsNot Nothing Then
                            calPicture.Visible = True
                            ' The Tag is set only after a successful load, so a photo that failed
                            ' to load is tried again on the next render.
                            calPicture.Tag = m_xContact.Value("Photo")
                        End If
                    End If
                Else
                    calPicture.BorderStyle = BorderStyle.None
                    calPicture.Left = Me.Width - 20
                    calPicture.Size = New Size(16, 16)
                    calPicture.Image = Resources.GetPicture(m_xContact.Value("Picture"))
                    ' Clearing the Tag makes sure a photo that arrives later is loaded instead of
                    ' being skipped by the comparison above.
                    calPicture.Tag = ""
                End If
                calPicture.Visible = Not (calPicture.Image Is Nothing)

                sName = m_xLocal.Value("DisplayName", "")
                ' The number is followed by the name only when the two differ; with tel "201" and
                ' name "201" the label is just "201".
                calLocal.Text = Trim(m_xLocal.Value("DisplayTel") & "  " & IIf(sName <> m_xLocal.Value("DisplayTel"), sName, ""))
                ' Right-aligns the label at x = 260, moved further left by the picture's width
                ' whenever a picture is shown.
                calLocal.Left = (260 - calLocal.Width) - IIf(calPicture.Image Is Nothing, 0, calPicture.Width)

                If m_xLocal Is Nothing Then

                ElseIf UCase(m_xLocal.Name) = "CALLEDCONTACT" AndAlso m_xLocal.Value("Tel") <> Common.xCombinedSettings.Value(gDeviceMode & "\Devices\MainDevice\Device", "") Then
                    calLocal.Visible = True
                    calDDI.Visible = True
                Else
                    calLocal.Visible = False
                    calDDI.Visible = False
                End If
                calDDI.Left = calLocal.Left - 16

                ' Any state other than CONNECTED or CONFERENCED, for example ringing or dial tone,
                ' keeps the panel from fading away; established calls fade out.
                Permanent = (xValues.Value("State") <> "CONNECTED" And xValues.Value("State") <> "CONFERENCED")

                ' Actions from each of the contact's Data entries are added after the call's own
                ' actions, and each gets the CRM16 icon when it has no picture.
                For Each xData In m_xContact.SubPacket("Data").SubPackets
                    For Each xAction In xData.SubPacket("Actions").SubPackets
                        If Len(xAction.Value("Picture")) = 0 Then xAction.Value("Picture") = "CRM16"
                        xActions.Append(xAction.Clone("Action"))
                        bNoActions = False
                    Next
                Next

                ' bNoActions tracks only the contact's Data actions, so "New contact" is added
                ' whenever the contact has none, even if the call has its own actions.
                If bNoActions Then
                    xAction = New dbPacket("Action", "Text=New contact,Picture=ContactNew16")
                    xAction.Value("Action") = "DeviceAction(Action=CreateContact)"
                    xActions.Append(xAction)
                End If

                For Each xAction In xActions.SubPackets
                    ' InStr returns 0 when the name does not contain "Action" (case ignored), so
                    ' other sub-packets never take a button slot.
                    If InStr(xAction.Name, "Action", CompareMethod.Text) = 0 Then Continue For
                    ' "SENDDIGITS" is exactly ten characters, so any action string that starts
                    ' with it is hidden when the device cannot send digits.
                    If Not SupportDtmf AndAlso UCase(Strings.Left(xAction.Value("Action"), 10)) = "SENDDIGITS" Then Continue For
                    With btnActions(iAction)
                        .Tag = xAction.Value("Action")
                        ToolTip.SetToolTip(btnActions(iAction), QT(xAction.Value("Text")))
                        .Image = Resources.GetPicture(xAction.Value("Picture"))
                        ' Slot 1 always shows text at 72 px. The other slots become 20 px icons
                        ' unless the Action count is two or fewer, in which case they keep their
                        ' text too.
                        If iAction = 1 Or xActions.SubPackets("Action").Count <= 2 Then
                            .Text = QT(xAction.Value("Text"))
                            .Width = 72
                        Else
                            .Text = ""
                            .Width = 20
                        End If
                        .Visible = True
                        .BringToFront()
                    End With
                    iAction += 1
                    ' Stops after slot 8, the array's upper bound, so extra actions are dropped.
                    If iAction > UBound(btnActions) Then Exit For
                Next

                If xActions.Valid Then

                    ' User applications with Id BUTTON fill remaining slots as icons whose Tag is
                    ' Custom(name,ConnectionId=<this call>).
                    For Each xApplication In Common.xCombinedSettings.SubPacket("User\Events\Applications").SubPackets
                        ' Each application whose Id is BUTTON, in any case, takes the next free
                        ' slot. An application named Lookup on call 42 gets the Tag
                        ' "Custom(Lookup,ConnectionId=42)". Its tooltip text is used as is,
                        ' without translation.
                        Select Case UCase(xApplication.Value("Id"))
                            Case "BUTTON"
                                If iAction <= UBound(btnActions) Then
                                    With btnActions(iAction)
                                        ToolTip.SetToolTip(btnActions(iAction), xApplication.Value("Text"))
                                        .Text = ""
                                        .Width = 20
                                        .Image = Resources.GetPicture("CustomEvent16")
                                        .Tag = "Custom(" & xApplication.Name & ",ConnectionId=" & xValues.Id & ")"
                                        .Visible = True
                                        .BringToFront()
                                    End With
                                End If
                                iAction += 1
                                ' Stops listing applications once all eight slots are used.
                                If iAction > UBound(btnActions) Then Exit For
                        End Select
                    Next
                End If

                pnlCall.Visible = True
                pnlMessage.Visible = False

            Case "MESSAGE"

                Caption.Text = QT(xValues.Value("Banner\Label"))
                ' For messages the whole packet acts as the contact, so button clicks send the
                ' message itself with the action.
                m_xContact = xValues
                pnlMessage.BackColor = Color.White

                Message.Visible = False
                ' Message stays hidden while Message2 shows the read-only body. Message's Tag
                ' still drives Message_Click for clicks on both controls.
                Message2.Readonly = True
                Message2.Text = xValues.Value("Body")
                Message2.Visible = True

                ' This replaces the banner caption set a few lines above, so the sender's name is
                ' what shows.
                Caption.Text = QT("Message") & ": " & xValues.Value("CreateUser\Name")
                ' Two commands separated by ";": first mark the message read, then open its
                ' thread. Message_Click splits the string and runs them in that order.
                Message.Tag = "setread(message,Id=" & xValues.Value("Id") & ");" & "message(ThreadMessageId=" & xValues.Value("ThreadMessageId") & ")"
                btnClose.Tag = "setread(message,Id=" & xValues.Value("Id") & ")"

                pnlMessage.Visible = True
                pnlCall.Visible = False
                ' Messages never fade out on their own; they stay until dismissed, replied to or
                ' closed.
                Permanent = True

                With btnActions(1)
                    .Tag = "setread(Message,Id=" & xValues.Value("Id") & ")"
                    ToolTip.SetToolTip(btnActions(iAction), QT("Dismiss"))
                    .Image = Resources.GetPicture("MessageRead16")
                    .Text = QT("Dismiss")
                    .Visible = True
                    .BringToFront()
                End With
                With btnActions(2)
                    ' With a thread id, Reply opens that thread. Without one, it marks the thread
                    ' read and starts a new message to the sender's short name.
                    If xValues.HasValue("ThreadMessageId") Then
                        .Tag = "message(ThreadMessageId=" & xValues.Value("ThreadMessageId") & ")"
                    Else
                        .Tag = "setread(Thread,Id=" & xValues.Value("Id") & ");" & "message(Destination=" & xValues.Value("CreateUser\ShortName") & ")"
                    End If
                    ToolTip.SetToolTip(btnActions(2), QT("Reply to message"))
                    .Image = Resources.GetPicture("Reply16")
                    .Text = QT("Reply")
                    .Visible = True
                    .BringToFront()
                End With
                ' Slots 1 and 2 are used, so hiding starts at slot 3.
                iAction = 3
        End Select

        ' Hides every slot past the last one filled, so buttons from an earlier render do not
        ' linger. For an entity type that matches no case, iAction is still 1 and all eight slots
        ' are hidden.
        For i = iAction To 8
            btnActions(i).Visible = False
        Next

    End Sub

    Public Sub Caption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Panel.MouseDown, Caption.MouseDown
        '------------------------------------------------------------
        'Description:   Allows us to drag the window.
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.Caption_MouseDown")
        Resume Next
StartProcedure:
        ' Releasing the mouse and sending a non-client button-down on the caption makes Windows
        ' start a normal title-bar drag, so the borderless form moves when Panel or Caption is
        ' dragged.
        Win32.ReleaseCapture()
        Win32.SendMessage(Me.Handle, Win32.WM_NCLBUTTONDOWN, Win32.HT_CAPTION, 0)
    End Sub


    Private Sub frmPreview_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        '------------------------------------------------------------
        'Description:   Sets the branding and the action buttons
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & "  @  PreviewPanel.DoAction")
        Resume Next
StartProcedure:
        Panel.BackgroundImage = libBranding.GetBrandingImage("BannerM")
        Caption.ForeColor = libBranding.GetBrandingColor("BannerForecolor", Color.White)

        ' Maps the designer buttons into slots 1 to 8 so Render can fill them by index. This must
        ' happen before Render runs, which Initialize ensures through Show.
        btnActions(1) = btnAction1
        btnActions(2) = btnAction2
        btnActions(3) = btnAction3
        btnActions(4) = btnAction4
        btnActions(5) = btnAction5
        btnActions(6) = btnAction6
        btnActions(7) = btnAction7
        btnActions(8) = btnAction8
    End Sub


    Private Sub FadeTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FadeTimer.Tick
        '------------------------------------------------------------
        'Description:   Triggers when the fade timer goes off.
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.FadeTimer_Tick")
        Resume Next
StartProcedure:
        ' Once the first long delay ends, each later tick comes 200 ms apart. At 0.05 per tick, a
        ' panel at 0.8 needs about sixteen ticks, roughly 3.2 s, to reach zero.
        SetTimer(200)
        m_Opacity -= 0.05
        ' Opacity is applied only when branding is not "NONE" and transparency is on; otherwise
        ' the level still drops and the form closes without visibly fading.
        If UCase(Common.xCombinedSettings.Value("User\Interface\Branding", Nothing)) <> "NONE" And Not m_Opacity60 = 1 Then Me.Opacity = m_Opacity
        ' A permanent panel that drops below the resting level goes back to it with the long
        ' delay, so it pulses down one step and recovers instead of closing.
        If Permanent And m_Opacity < m_Opacity80 Then SetTimer(0)
        If m_Opacity <= 0 Then Me.Close()
    End Sub

    Public Sub SetTimer(ByVal iDuration As Integer)
        '------------------------------------------------------------
        'Description:   Sets the timer to fade the panel
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.SetTimer")
        Resume Next
StartProcedure:
        ' Always forces a restart, so the delay runs again from the start even if the interval has
        ' not changed.
        SetTimer(iDuration, True)
    End Sub

    Public Sub SetTimer(ByVal iDuration As Integer, ByVal bReset As Boolean)
        '------------------------------------------------------------
        'Description:   Sets the timer to fade the panel
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.SetTimer")
        Resume Next
StartProcedure:
        If iDuration = 0 Then
            ' Zero is read as "use the User\FadeTimer setting", which defaults to 5000 ms; Val
            ' returns 0 for a value that is not numeric.
            iDuration = CInt(Val(Common.xCombinedSettings.Value("User\FadeTimer", "5000")))
            If m_Opacity < m_Opacity80 Then
                m_Opacity = m_Opacity80
                Me.Opacity = m_Opacity
            End If
        End If
        ' The close button shows only at full opacity. Mouse moves set opacity to 1 and then show
        ' the button, so it appears while the pointer is over the panel.
        If m_Opacity <> 1 Then btnClose.Visible = False
        ' Restarting the timer resets its countdown, so when bReset is False and the interval is
        ' already correct, the running countdown is left alone.
        If FadeTimer.Interval <> iDuration Or bReset Then
            FadeTimer.Enabled = False
            FadeTimer.Interval = iDuration
            FadeTimer.Enabled = True
        End If
    End Sub

    Public Sub ForceClose()
        '------------------------------------------------------------
        'Description:   Timer overrun - close the screen
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.ForceClose")
        Resume Next
StartProcedure:
        ' Can be called from any thread; the close happens later on the UI thread.
        If Me.InvokeRequired Then Me.BeginInvoke(New Delegate_ForceClose(AddressOf ForceClose)) : Exit Sub
        Me.Close()
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        '------------------------------------------------------------
        'Description:   Clicked on the x. Remove it.
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.picClose_Click")
        Resume Next
StartProcedure:
        ' The close button's Tag holds the mark-read command for messages. It is raised without a
        ' contact, then the tray menu drops this preview by the form's Tag.
        oTrayMenu.RaiseAction(sender.tag, Nothing)
        oTrayMenu.RemovePreview(Me.Tag)
        Me.Close()
    End Sub


    Private Sub btnActions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAction1.Click, btnAction2.Click, btnAction3.Click, _
                                                                btnAction4.Click, btnAction5.Click, btnAction6.Click, btnAction7.Click, btnAction8.Click
        '------------------------------------------------------------
        'Description:   Clicked on an icon. Tell the main thread
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.btnActions_Click")
        Resume Next
StartProcedure:
        ' Sends the clicked slot's Tag with the current contact. Message panels are also removed
        ' from the tray menu's list, but this method does not close the form itself.
        oTrayMenu.RaiseAction(sender.tag, m_xContact)
        If m_Type = "MESSAGE" Then oTrayMenu.RemovePreview(Me.Tag)
    End Sub

    Private Sub calContactName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles calContactName.Click, calContactTel.Click
        '------------------------------------------------------------
        'Description:   Clicked on a new item
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.calContactName_Click")
        Resume Next
StartProcedure:
        ' The name and number labels both use calContactName's Tag, which Render sets to the same
        ' ShowCall command as the call panel. An empty Tag means no call has been rendered.
        If Len(calContactName.Tag) = 0 Then Exit Sub
        oTrayMenu.RaiseAction(calContactName.Tag, m_xContact)
    End Sub

    Private Sub frmPreview_MouseMove(ByVal sender As Object, ByVal e As System.EventArgs) Handles Caption.MouseMove, Panel.MouseMove, btnClose.MouseMove, calContactName.MouseMove, calContactTel.MouseMove, MainPanel.MouseMove, _
                                                                ActionPanel.MouseMove, btnAction1.MouseMove, btnAction2.MouseMove, btnAction3.MouseMove, btnAction4.MouseMove, btnAction5.MouseMove, btnAction6.MouseMove
        '------------------------------------------------------------
        'Description:   Move the mouse. Bring into focus.
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.frmPreview_MouseMove")
        Resume Next
StartProcedure:
        ' Hovering brings the panel back to full opacity. Because the level is then 1, the next
        ' SetTimer(0) leaves it there instead of dropping it to the resting level.
        If Not m_Opacity = 1 Then
            m_Opacity = 1
            Me.Opacity = m_Opacity
        End If
        ' Puts back the long delay if the fast 200 ms fade was running, but without bReset an
        ' already running long delay keeps counting.
        SetTimer(0, False)
        btnClose.Visible = True
    End Sub

    Private Sub pnlCall_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlCall.Click
        '------------------------------------------------------------
        'Description:   Clicked on the call panel
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.pnlCall_Click")
        Resume Next
StartProcedure:
        oTrayMenu.RaiseAction(pnlCall.Tag, m_xContact)
    End Sub

#Region "Message object"

    Private Sub Message_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Message.Click, Message2.Click
        '------------------------------------------------------------
        'Description:   Clicked on a message
        '------------------------------------------------------------
        'Inputs:        n/a
        'Outputs:       n/a
        '------------------------------------------------------------
        On Error GoTo ErrorHandler
        GoTo StartProcedure
ErrorHandler:
        Common.DealError(Err.Description & " @ PreviewPanel.pnlMessage_Click")
        Resume Next
StartProcedure:
        ' Runs each non-empty ";" separated command in order, so a trailing or doubled separator
        ' is ignored, and then removes this preview from the tray menu.
        For Each sFrom As String In CStr(Message.Tag).Split(";"c)
            If Len(sFrom) > 0 Then oTrayMenu.RaiseAction(sFrom, Nothing)
        Next
        oTrayMenu.RemovePreview(Me.Tag)
    End Sub
#End Region

    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            '------------------------------------------------------------
            'Description:   Makes the app not show on the taskbar
            '------------------------------------------------------------
            'Inputs:        n/a
            'Outputs:       n/a
            '------------------------------------------------------------
            On Error GoTo ErrorHandler
            GoTo StartProcedure
ErrorHandler:
            Common.DealError(Err.Description & " @ frmPhone.CreateParams")
            Resume Next
StartProcedure:

            Dim cParams As CreateParams = MyBase.CreateParams

            ' ORs one extra extended-style bit into the base value, so every style the base class
            ' set is kept.
            cParams.ExStyle = cParams.ExStyle Or &H8000000

            Return cParams
        End Get
    End Property

    Private Sub frmPreview_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Caption.MouseMove, Panel.MouseMove, btnClose.MouseMove, calContactName.MouseMove, calContactTel.MouseMove, MainPanel.MouseMove, _
                                                                ActionPanel.MouseMove, btnAction1.MouseMove, btnAction2.MouseMove, btnAction3.MouseMove, btnAction4.MouseMove, btnAction5.MouseMove, btnAction6.MouseMove
    End Sub
End Class
