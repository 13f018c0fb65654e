''' <summary>
''' Shows one telephony device's status in a user control: a status picture, a voice-mail picture, a
''' forward or DND picture, the user's name and an absence message. Initialize stores the device,
''' reads its capabilities, hooks the ring timer and draws once. After that, each device event calls
''' Redraw, which reads the device's "Data" packet into m_Settings and rebuilds the whole display
''' from it. Redraw also sets picForward.Tag, which pic_Click reads to choose the items shown in
''' mnuForward. The menu and message handlers ask the device to change through Feature, SetProperty
''' or SetUserState instead of changing the display themselves.
''' </summary>
Public Class SessionStatus

	''' <summary>
	''' Lets Redraw queue itself onto the UI thread through BeginInvoke.
	''' </summary>
	Public Delegate Sub Delegate_Redraw()

	''' <summary>
	''' Set by Initialize; WithEvents routes its DeviceEvent to m_Device_DeviceEvent. Only
	''' txtMessage_LostFocus checks it for Nothing, and the other handlers expect Initialize to have
	''' run.
	''' </summary>
	Private WithEvents m_Device As UCClient.Interfaces.IDeviceTelephony = Nothing
	''' <summary>
	''' Holds the packet from the last Redraw, so txtMessage_LostFocus and tsForwardCancel_Click act
	''' on the state as of that redraw.
	''' </summary>
	Private m_Settings As New UCClient.dbPacket()
	''' <summary>
	''' Device state from the last Redraw; RingTimer_Tick blinks the status picture only for
	''' "RINGING" and "HELD".
	''' </summary>
	Private m_State As String = ""
	''' <summary>
	''' Chooses how txtMessage_LostFocus saves the absence text.
	''' </summary>
	Private m_FirstParty As Boolean = False

	''' <summary>
	''' ts_Click raises this with the item name minus its first two characters ("tsProfileBusy"
	''' gives "ProfileBusy"). A handler that sets bHandled to True suppresses the built-in action.
	''' </summary>
	Public Event MenuClick(ByVal sMenuItem As String, ByRef bHandled As Boolean)

	Public Sub Initialize(ByVal Device As UCClient.Interfaces.IDeviceTelephony)
		' With Resume Next, a failing statement is reported through DealError and execution
		' carries on with the statement after it; the GoTo jumps past the handler on the normal
		' path.
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.Initialize")
		Resume Next
StartProc:

		' If there is no Capabilities packet, m_FirstParty stays False, so message edits go
		' through SetUserState.
		Dim p As UCClient.dbPacket = CType(Device.GetProperty("Capabilities"), UCClient.dbPacket)
		If p IsNot Nothing AndAlso IsTrue(p.Value("FirstParty")) Then
			m_FirstParty = True
		End If

		m_Device = Device
		tsForwardDest.Text = QT("(Enter destination)")
		' The picture is set once here; Redraw only toggles its visibility from MessageState.
		picVM.Image = My.Resources.MailOn
		ToolTip1.SetToolTip(picVM, QT("Message waiting"))
		' A second Initialize attaches the tick only once.
		RemoveHandler RingTimer.Tick, AddressOf Me.RingTimer_Tick
		RingTimer.AttachEvent(New RingTimerClass.TickEventHandler(AddressOf Me.RingTimer_Tick))
		' Draws the current state at once instead of waiting for the first device event.
		Redraw()
	End Sub

	Public Sub Redraw()
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.Redraw")
		Resume Next
StartProc:
		' BeginInvoke queues the same call on the UI thread and returns without waiting.
		If Me.InvokeRequired Then
			BeginInvoke(New Delegate_Redraw(AddressOf Redraw))
		Else
			m_Settings = CType(m_Device.GetProperty("Data"), UCClient.dbPacket)
			' A missing Data packet is replaced by an empty one, so the reads below run against an
			' empty packet.
			If m_Settings Is Nothing Then m_Settings = New UCClient.dbPacket()

			m_State = CType(m_Settings.Value("State"), String)
			Dim ForwardState As String = CType(m_Settings.Value("ForwardState", "OFF"), String)
			Dim MessageState As String = CType(m_Settings.Value("MessageState", "OFF"), String)
			picStatus.Image = PeerPicture("Device", m_State, CType(m_Settings.Value("UserState"), String))
			ToolTip1.SetToolTip(picStatus, QT("Status") & ": " & QT(Proper(m_State)))
			picVM.Visible = IsTrue(MessageState)

			' Forwarding takes precedence over DND. For example, ForwardState "1234" with DND on
			' shows the forward picture and Tag "FORWARD". Only an empty ForwardState, or "OFF" in
			' any case, lets DND show.
			If Len(ForwardState) > 0 And (UCase(ForwardState) <> "OFF") Then
				picForward.Image = EntityPicture("Forward", "ON")
				picForward.Tag = "FORWARD"
				ToolTip1.SetToolTip(picForward, QT("Forward") & ": " & QT(ForwardState))
			ElseIf IsTrue(CType(m_Settings.Value("DNDState", "OFF"), String)) Then
				picForward.Image = EntityPicture("Dnd", "ON")
				picForward.Tag = "DND"
				ToolTip1.SetToolTip(picForward, QT("DND") & ": " & QT("On"))
			Else
				picForward.Image = EntityPicture("Forward", "OFF")
				picForward.Tag = ""
				ToolTip1.SetToolTip(picForward, QT("Forward") & ": " & QT("Off"))
			End If

			lblName.Text = m_Settings.Value("ShortName") & " " & m_Settings.Value("Name")
			txtMessage.Text = CType(m_Settings.Value("AbsenceText"), String)
			' An empty message shows a gray placeholder; txtMessage stays hidden until lblMessage
			' is clicked.
			If Len(txtMessage.Text) = 0 Then
				lblMessage.Text = QT("(Enter message)")
				lblMessage.ForeColor = Color.Gray
			Else
				lblMessage.Text = txtMessage.Text
				lblMessage.ForeColor = Me.ForeColor
			End If
		End If
	End Sub

	''' <summary>
	''' The packet is ignored, and the whole display is rebuilt from the device's Data property.
	''' </summary>
	Private Sub m_Device_DeviceEvent(ByVal Packet As UCClient.dbPacket) Handles m_Device.DeviceEvent
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.m_Device_DeviceEvent")
		Resume Next
StartProc:
		Redraw()
	End Sub

	Private Sub txtMessage_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtMessage.KeyPress
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + " @ CallList.txtMessage_KeyPress")
		Resume Next
StartProc:
		' Both Enter and Escape commit through the LostFocus path, so Escape does not discard the
		' edit.
		If e.KeyChar = vbCr Or e.KeyChar = ChrW(Keys.Escape) Then txtMessage_LostFocus(Nothing, Nothing)
	End Sub

	Private Sub txtMessage_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMessage.LostFocus
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.txtMessage_LostFocus")
		Resume Next
StartProc:
		' Hiding the editor lets lblMessage show again.
		txtMessage.Visible = False
		If m_Device Is Nothing Then Exit Sub

		If m_FirstParty Then
			' The text is sent first: the device may report the change at once, and the Redraw
			' that follows refills txtMessage from the device.
			m_Device.SetProperty("AbsenceText", txtMessage.Text)
			' UserState is sent again, unchanged, from m_Settings together with the new text.
			m_Device.SetProperty("UserState", m_Settings.Value("UserState"))
		Else
			' Keeps the current user state and passes the new text; the Redraw after it updates
			' lblMessage right away.
			SetUserState(CType(m_Settings.Value("UserState"), String), txtMessage.Text, Nothing)
			Redraw()
		End If
	End Sub

	Private Sub pic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picStatus.Click, picForward.Click
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.pic_Click")
		Resume Next
StartProc:
		Dim bHasForward As Boolean = gSession.HasPolicy("Forward")

		Dim p As UCClient.dbPacket = CType(m_Device.GetProperty("Capabilities"), UCClient.dbPacket)

		' The Agent items appear only when the capabilities report Agent; the default "0" keeps
		' them hidden.
		tsAgent.Visible = IsTrue(CType(p.Value("Agent", "0"), String))
		ToolStripSeparator1.Visible = IsTrue(CType(p.Value("Agent", "0"), String))
		ToolStripSeparator2.Visible = bHasForward

		' Concatenating "" turns a Nothing Tag into "", which falls to Case Else. While forwarding
		' or DND is active, only the cancel item is offered, with a label for the active one.
		' Every forward-related item also depends on the Forward policy.
		Select Case picForward.Tag & ""
			Case "FORWARD"
				tsForward.Visible = False
				tsDND.Visible = False
				tsForwardCancel.Visible = bHasForward
				tsForwardCancel.Text = QT("&Cancel Forward", True)
			Case "DND"
				tsForward.Visible = False
				tsDND.Visible = False
				tsForwardCancel.Visible = bHasForward
				tsForwardCancel.Text = QT("&Cancel Do Not Disturb", True)
			Case Else
				tsForward.Visible = bHasForward
				tsDND.Visible = bHasForward
				tsForwardCancel.Visible = False
		End Select
		' The menu opens under picForward, even when picStatus was the one clicked.
		mnuForward.Show(picForward, New Point(0, picForward.Height), ToolStripDropDownDirection.Right)
	End Sub

	Private Sub tsDnd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsDND.Click
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.tsDnd_Click")
		Resume Next
StartProc:
		' This only asks the device; the picture changes when Redraw next reads the state.
		m_Device.Feature("DND", "ON")
	End Sub

	Private Sub tsForwardDest_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardDest.GotFocus, tsForwardDest.Enter
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.tsForwardDest_Enter")
		Resume Next
StartProc:
		' Removes the italic gray placeholder so the user types into an empty, regular-font box.
		tsForwardDest.Text = ""
		tsForwardDest.Font = New Font(tsForwardDest.Font, FontStyle.Regular)
		tsForwardDest.ForeColor = Color.Black
	End Sub

	Private Sub tsForwardDest_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tsForwardDest.KeyPress
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.tsForwardDest_KeyPress")
		Resume Next
StartProc:
		If e.KeyChar = vbCr Or e.KeyChar = ChrW(Keys.Escape) Then tsForwardDest_LostFocus(Nothing, Nothing)
	End Sub

	Private Sub tsForwardDest_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardDest.LostFocus
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.tsForward_LostFocus")
		Resume Next
StartProc:
		' An unchanged placeholder means nothing was entered, for example on a focus loss after a
		' commit has already reset the box. Returning here leaves the menu open.
		If tsForwardDest.Text = QT("(Enter destination)") Then Exit Sub

		' A blank entry skips the Feature call, but the box is still reset and the menu hidden.
		tsForwardDest.Text = Trim(tsForwardDest.Text)
		If Len(tsForwardDest.Text) > 0 Then
			m_Device.Feature("Forward", tsForwardDest.Text)
		End If

		tsForwardDest.Text = QT("(Enter destination)")
		tsForwardDest.Font = New Font(tsForwardDest.Font, FontStyle.Italic)
		tsForwardDest.ForeColor = Color.Gray

		mnuForward.Hide()
	End Sub

	Private Sub tsForwardCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsForwardCancel.Click
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.tsForward_Click")
		Resume Next
StartProc:

		' The choice comes from m_Settings, not the Tag: a non-empty, non-"OFF" ForwardState
		' cancels forwarding, and anything else cancels DND, the same precedence Redraw uses.
		Dim ForwardState As String = CType(m_Settings.Value("ForwardState", "OFF"), String)
		If Len(ForwardState) > 0 And (UCase(ForwardState) <> "OFF") Then
			m_Device.Feature("Forward", "OFF")
		Else
			m_Device.Feature("DND", "OFF")
		End If
	End Sub

	''' <summary>
	''' For RINGING, the picture changes only on quarters 0 and 2, so each phase lasts two quarters;
	''' HELD alternates every quarter, blinking twice as fast. Other states keep the picture Redraw
	''' set.
	''' </summary>
	Public Sub RingTimer_Tick(ByVal Quarter As Integer)
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.RingTimer_Tick")
		Resume Next
StartProc:
		' The timer ticks on a pool thread; the picture is changed on the UI thread.
		If Me.InvokeRequired Then
			' Quarter is passed along so the queued call draws the same phase.
			BeginInvoke(New RingTimerClass.TickEventHandler(AddressOf RingTimer_Tick), Quarter)
			Exit Sub
		End If
		If m_State = "RINGING" Then
			Select Case Quarter
				Case 0
					picStatus.Image = EntityPicture("DEVICE", m_State)
				Case 2
					picStatus.Image = EntityPicture("DEVICE", "UNKNOWN")
			End Select
		ElseIf m_State = "HELD" Then
			Select Case Quarter
				Case 0, 2
					picStatus.Image = EntityPicture("DEVICE", m_State)
				Case 1, 3
					picStatus.Image = EntityPicture("DEVICE", "UNKNOWN")
			End Select
		End If
	End Sub

	Private Sub SessionStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.Load")
		Resume Next
StartProc:
		' Clears the designer text so nothing stale shows before the first Redraw.
		lblName.Text = ""
		txtMessage.Text = ""
	End Sub

	Private Sub ts_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsAgentLogin.Click, tsAgentLogout.Click, tsProfileAvailable.Click, tsProfileBusy.Click, tsProfileAway.Click
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.ts_Click")
		Resume Next
StartProc:
		Dim Handled As Boolean = False
		RaiseEvent MenuClick(Mid(CType(sender.name, String), 3), Handled)
		If Handled Then Exit Sub

		Select Case UCase(sender.name)
			Case "TSAGENTLOGIN"
				Dim frm As New frmAgent()
				frm.AttemptLoginOut(Me.ParentForm, m_Device, "LOGIN")
			Case "TSAGENTLOGOUT"
				Dim frm As New frmAgent()
				frm.AttemptLoginOut(Me.ParentForm, m_Device, "LOGOUT")
			Case "TSPROFILEAVAILABLE", "TSPROFILEBUSY", "TSPROFILEAWAY"
				' For a device whose ShortName is "UCCLIENT.COMMONDEVICE", the text after
				' "tsProfile" (from character 10) goes to SetUserState; for example, tsProfileBusy
				' gives "Busy". Other devices get BUSY, AWAY or AVAILABLE from the first four
				' characters of that text, so tsProfileAway sets AWAY.
				If UCase(m_Device.GetProperty("ShortName")) = "UCCLIENT.COMMONDEVICE" Then
					SetUserState(Mid(CType(sender.name, String), 10))
				Else
					Select Case UCase(Mid(CType(sender.name, String), 10, 4))
						Case "BUSY", "MEET"
							m_Device.SetProperty("UserState", "BUSY")
						Case "AWAY", "OUT"
							m_Device.SetProperty("UserState", "AWAY")
						Case Else
							m_Device.SetProperty("UserState", "AVAILABLE")
					End Select
				End If
		End Select
	End Sub

	Public Sub Translate()
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.Translate")
		Resume Next
StartProc:
		' The menu is translated in its own call as well as the control.
		FenviLor.Translate(Me)
		FenviLor.Translate(mnuForward)
	End Sub

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub lblMessage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblMessage.Click
		On Error GoTo ErrorHandler
		GoTo StartProc
ErrorHandler:
		DealError(Err.Description + "  @  SessionStatus.lblMessage_Click")
		Resume Next
StartProc:

		' Shows the editor over the label; the edit ends in txtMessage_LostFocus.
		txtMessage.Visible = True
		txtMessage.Focus()
	End Sub

End Class
