' Hosts one chat thread inside a control. It collects destination names, checks each through the
' linked messaging device, sends typed text to every non-empty name, and draws each message of the
' thread in pnlMessages as a header label plus a read-only message control. Destination text is
' taken on Leave and cleared, then rebuilt on the UI thread as a pool-thread validation returns
' each name; the filled array replaces m_Destinations at the end. Device events for this thread
' are marshalled onto the UI thread before drawing. The thread id stays in the comma-separated
' m_ActiveThreads list from Initialize until Disposed, so an Initialize overload must run before
' sending or receiving.
Imports UCClient
Imports UCClient.Interfaces

Public Class Chat


    'Raised when Module wants to perform an Action.
    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    'Raised when Item wants to escape from itself.
    Public Event EscapePressed(ByVal sender As Object, ByVal e As System.EventArgs)

	'Raised when Destination is changed
	Public Event DestinationChanged(ByVal sDestination As String, ByVal Destinations() As MessageDestination)

	'Raised when Message is added
	Public Event MessageReceived(ByVal sId As String, ByVal xMessage As dbPacket)


    ''' <summary>
    ''' Declared WithEvents so the device's DeviceEvent reaches m_Device_DeviceEvent; set by
    ''' Initialize and cleared on dispose.
    ''' </summary>
    Private WithEvents m_Device As IDeviceMessaging = Nothing 'Linked Device

	''' <summary>
	''' When True, a plain Enter also sends; otherwise only Ctrl+Enter does.
	''' </summary>
	Private m_SendOnCtrlEnter As Boolean
	''' <summary>
	''' Starts with one slot and is filled by rtbDestination_Validate, which replaces the whole
	''' array rather than editing it in place.
	''' </summary>
	Private m_Destinations(0) As MessageDestination
	''' <summary>
	''' Only its last 36 characters are stored in m_ActiveThreads and compared against incoming
	''' packets.
	''' </summary>
	Private m_ThreadId As String

	''' <summary>
	''' When False, each message gets its own small header label above it; when True, sender and
	''' time are written as a bold RTF prefix inside the message instead.
	''' </summary>
	Private bDataInMsg As Boolean = False

#Region " Windows "
	''' <summary>
	''' Starts a new thread with an empty destination.
	''' </summary>
	Public Sub Initialize(ByVal Device As IDeviceTelephony)
		On Error GoTo FuncFail
		Initialize(Device, "")
		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  CallPage.Initialize")
		Resume Next
	End Sub
	''' <summary>
	''' Opens the thread that xMessage belongs to. Up to 100 stored messages of that thread are
	''' replayed through the device-event handler with Block set, so they are drawn synchronously
	''' and in order.
	''' </summary>
	Public Sub Initialize(ByVal Device As IDeviceTelephony, ByVal xMessage As dbPacket)
		On Error GoTo FuncFail
		Dim xResult As dbResult
		Dim xMsg As dbPacket
		' Starts with a comma and collects each fetched id followed by a comma, for the lookup
		' further down.
		Dim sMessages As String = ","
		' A missing message becomes an empty packet, so the lookups below still run.
		If xMessage Is Nothing Then xMessage = New dbPacket()

		'
		'Init data user
		Initialize(Device, xMessage.Value("CreateUser\ShortName"))

		'
		'Get Thread reference
		' The new GUID that the call above registered gives way to this thread's id.
		SyncLock m_ActiveThreads
			m_ActiveThreads = Replace(m_ActiveThreads, "," & Microsoft.VisualBasic.Right(m_ThreadId, 36) & ",", ",", 1, -1, CompareMethod.Text)
		End SyncLock
		' Falls back to a new GUID when the packet carries no ThreadMessageId.
		m_ThreadId = CStr(xMessage.Value("ThreadMessageId", GetGuid(False)))
		SyncLock m_ActiveThreads
			m_ActiveThreads = m_ActiveThreads & Microsoft.VisualBasic.Right(m_ThreadId, 36) & ","
		End SyncLock
		' Layout is held while many controls are added and released after the replay.
		pnlMessages.SuspendLayout()

		xResult = m_Device.GetMessages(New dbFilter("ThreadMessageId", m_ThreadId), 100)
		If xResult.Success = True Then
			For Each xMsg In xResult.Entities
				sMessages = sMessages & xMsg.Id & ","
				' Marked as an update so the handler does not drop it; Block makes it use Invoke
				' rather than BeginInvoke when called off the UI thread.
				xMsg.Value("Event") = "MESSAGEUPDATE"
				xMsg.Value("Block") = "1"
				m_Device_DeviceEvent(xMsg)
			Next
		End If

		' Draws xMessage itself only when the fetched list did not already contain its id,
		' ignoring case. For example, with ",a1,b2," an id ending in "b2" is found and not drawn
		' twice.
		If InStr(sMessages, Microsoft.VisualBasic.Right(xMessage.Id, 36) & ",", CompareMethod.Text) = 0 Then
			m_Device_DeviceEvent(xMessage)
		End If

		pnlMessages.ResumeLayout()
		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  CallPage.Initialize2")
		Resume Next
	End Sub

	Public Sub Initialize(ByVal Device As IDeviceTelephony, ByVal sDestination As String)
		On Error GoTo FuncFail

		' Sets the device and registers a fresh thread id, then puts sDestination in the box and
		' runs the Leave logic so it is validated in the background.
		m_Device = Device
		m_ThreadId = GetGuid(False)
		SyncLock m_ActiveThreads
			m_ActiveThreads = m_ActiveThreads & Microsoft.VisualBasic.Right(m_ThreadId, 36) & ","
		End SyncLock
		rtbDestination.Text = sDestination
		Call rtbDestination_Leave(Nothing, Nothing)
		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  CallPage.Initialize3")
		Resume Next
	End Sub

	Public Property SendOnCtrlEnter() As Boolean
		Get
			Return m_SendOnCtrlEnter
		End Get
		Set(ByVal Value As Boolean)
			m_SendOnCtrlEnter = Value
		End Set
	End Property

    ''' <summary>
    ''' Sends the typed text, then echoes it locally as a read-only message, so the sender sees it
    ''' without waiting for a device event.
    ''' </summary>
    Private Sub msgCreate_CtrlEnterPressed(ByVal sender As Object, ByVal e As System.EventArgs) Handles msgCreate.CtrlEnterPressed
		On Error GoTo FuncFail
        Dim msg As New ctlMessage3

		'Remove the extra character that is inserted due to the events order
		msgCreate.RemoveLastCharacter()

		SendMessage()
        If Not bDataInMsg Then
            Dim lHead As New Label

            lHead.Dock = DockStyle.Top
            lHead.Height = 10
            lHead.Text = Format(Now, "t") & " " & QT("Me", False, "", "")
            lHead.Font = New Font(Me.Font.FontFamily, 7, FontStyle.Regular)
            lHead.ForeColor = Color.Navy
            lHead.AutoSize = True
            lHead.Parent = pnlMessages
            lHead.BringToFront()
            lHead.Visible = True
        End If


		With msg
			.Dock = DockStyle.Top
			.Height = 30
			.MessageColor = Color.White
			.Text = msgCreate.Text
            .rtb.ForeColor = Color.Navy
			.rtb.SelectionStart = 0
			.rtb.SelectionLength = 0
            ' The prefix lands at the start because the selection was just set to position 0 with
            ' no length.
            If bDataInMsg Then .rtb.SelectedRtf = "{\rtf1 \b " & QT("Me: ", False, "", "") & "\b0 (" & Format(Now, "t") & "): }"
            .Parent = pnlMessages
			.BringToFront()
			.Visible = True
			.AllowExpand = True
			.Readonly = True
			.SizeToFit()
		End With

		' Scrolling and DoEvents let the panel show the new message before the editor is cleared.
		pnlMessages.ScrollControlIntoView(msg)
		Application.DoEvents()

        'Clear Message
        msgCreate.Clear()


		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  Chat.msgCreate_CtrlEnterPressed")
		Resume Next
	End Sub

	''' <summary>
	''' Builds one packet with the text, the raw destination text and the thread id, and sends that
	''' same packet once per destination with a non-empty short name. Empty slots, such as the one
	''' after a trailing ";", are skipped.
	''' </summary>
	Public Function SendMessage() As Boolean
		On Error GoTo FuncFail
		Dim X As Integer
		Dim xMsg As New dbPacket("Values")
		xMsg.Value("Text") = msgCreate.Text
		xMsg.Value("Destination") = rtbDestination.Text
		xMsg.Value("ThreadMessageId") = m_ThreadId

		' Read once: a validation on a pool thread may replace the array meanwhile.
		Dim xDestinations() As MessageDestination = m_Destinations

		For X = 0 To xDestinations.Length - 1
			If Len(xDestinations(X).ShortName) <> 0 Then
				m_Device.SendMessage(xDestinations(X).ShortName, xMsg)
			End If
		Next
		Exit Function
FuncFail:
		DealError(Err.Description & "  @  Chat.SendMessage")
		Resume Next
	End Function

	Private Sub msgCreate_EnterPressed(ByVal sender As Object, ByVal e As System.EventArgs) Handles msgCreate.EnterPressed
		On Error GoTo FuncFail
		' A plain Enter sends only when SendOnCtrlEnter is on; otherwise it is left to the editor.
		If m_SendOnCtrlEnter Then
			msgCreate_CtrlEnterPressed(sender, e)
		Else
			'Do nothing
		End If
		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  Chat.msgCreate_EnterPressed")
		Resume Next
	End Sub

	''' <summary>
	''' Device event.
	''' </summary>
	''' <param name="Packet">Event</param>
	''' <remarks></remarks>
	Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent
		' Serves both live device events and replayed messages; it draws a header and a message
		' control, then marks the message read.
		On Error GoTo FuncFail

		Dim msg As ctlMessage3
		Dim sDate As String
        Dim dDate As Date
        Dim lHead As Label
        ' Stays black unless the message is found to be the current user's own.
        Dim ForeColor As Color = Color.Black

		' Only update events go on; a removed message is not drawn. MessageReceived is raised once,
		' on the UI thread, for each message of this thread that is added.
		Select Case UCase(Packet.Value("Event"))
			Case "MESSAGEUPDATE"
			Case Else
				Exit Sub
		End Select

        ' Events for other threads are dropped by comparing the last 36 characters of both thread
        ' ids.
        If Microsoft.VisualBasic.Right(CStr(Packet.Value("ThreadMessageId")), 36) <> Microsoft.VisualBasic.Right(m_ThreadId, 36) Then Exit Sub
        ' Off the UI thread the handler calls itself again, through Invoke when Block is true
        ' (waiting for the drawing) or BeginInvoke otherwise; the re-entry repeats the checks and
        ' then takes the Else branch.
        If Me.InvokeRequired Then
            If IsTrue(Packet.Value("Block")) Then
                Me.Invoke(New Delegate_Device_DeviceEvent(AddressOf m_Device_DeviceEvent), New Object() {Packet})
            Else
                Me.BeginInvoke(New Delegate_Device_DeviceEvent(AddressOf m_Device_DeviceEvent), New Object() {Packet})
            End If
        Else
            RaiseEvent MessageReceived(Packet.Id, Packet)
            ' A missing Sent value defaults to now. A message from another day shows a short date
            ' ("d") and one from today a short time ("t"), so a message sent yesterday shows its
            ' date rather than its time.
            dDate = CDate(Packet.Value("Sent", Now))

            sDate = Format(dDate, CStr(IIf(dDate.Date <> Now.Date, "d", "t")))
            If Not bDataInMsg Then
                lHead = New Label
                lHead.Dock = DockStyle.Top
                lHead.Height = 10
                lHead.Font = New Font(Me.Font.FontFamily, 7, FontStyle.Regular)

                ' A message counts as the user's own when the session user's ShortName equals the
                ' packet's creator ShortName; own messages get the localized "Me" label and navy
                ' text.
                If Not gSession.User Is Nothing AndAlso gSession.User.Value("ShortName") = Packet.Value("CreateUser\ShortName") Then
                    lHead.Text = Format(dDate, CStr(IIf(dDate.Date <> Now.Date, "d", "t"))) & " " & QT("Me", False, "", "")
                    lHead.ForeColor = Color.Navy
                    lHead.AutoSize = True
                    ForeColor = Color.Navy
                Else
                    lHead.Text = Format(dDate, CStr(IIf(dDate.Date <> Now.Date, "d", "t"))) & " " & Packet.Value("CreateUser\Name")
                    lHead.ForeColor = Color.FromArgb(64, 64, 64)
                    lHead.AutoSize = True
                End If
                lHead.Parent = pnlMessages
                lHead.BringToFront()
                lHead.Visible = True
            End If

            ' Each control docks to the top and is brought to front after its label, so the label
            ' sits above its message and later messages stack below earlier ones.
            msg = New ctlMessage3
            With msg
                .Dock = DockStyle.Top
                .Height = 30
                .Text = CStr(Packet.Value("Body"))
                .rtb.ForeColor = ForeColor
                If bDataInMsg Then msg.rtb.SelectedRtf = "{\rtf1 \b " & Packet.Value("CreateUser\Name") & " \b0 (" & sDate & "): }"
                .MessageColor = Color.White
                .Parent = pnlMessages
                .BringToFront()
                .Visible = True
                .AllowExpand = True
                .Readonly = True
                .SizeToFit()
            End With

            ' The message is marked read on the device only after it has been drawn.
            m_Device.SetRead("Message", Packet.Id, True)

            pnlMessages.ScrollControlIntoView(msg)
        End If
		Exit Sub
FuncFail:
		DealError(Err.Description & "  @  Chat.m_Device_DeviceEvent")
		Resume Next
	End Sub


	''' <summary>
	''' Resets the whole destination text to regular style, removing the underline and strikeout
	''' marks, and leaves the caret at the start.
	''' </summary>
	Private Sub rtbDestination_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtbDestination.Enter
		On Error GoTo FuncFail

		rtbDestination.SelectionStart = 0
		rtbDestination.SelectionLength = Len(rtbDestination.Text)
		rtbDestination.SelectionFont = New Font(rtbDestination.Font.Name, rtbDestination.Font.Size, FontStyle.Regular)
		rtbDestination.SelectionLength = 0
		Exit Sub
FuncFail:
		DealError(Err.Description & " @ Chat.rtbDestination_Enter")
		Resume Next
	End Sub

	Private Sub rtbDestination_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtbDestination.Leave
		On Error GoTo FuncFail
		Dim sName As String

		' The text is taken and the box emptied; validation runs on a thread-pool thread and
		' refills the box name by name through rtbDestination_Update.
		sName = rtbDestination.Text
		rtbDestination.Text = ""
		Call System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf rtbDestination_Validate), sName)
		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.rtbDestination_Leave")
		Resume Next
	End Sub

	'Validate destination
	Public Sub rtbDestination_Validate(ByVal state As Object)
		' Runs on a pool thread. Each name is trimmed, checked with ValidateDestination, stored in
		' order, and handed to the UI thread as valid when the result is above zero.
		On Error GoTo FuncFail
		Dim sNames() As String
		Dim X As Integer
		Dim xValid As ValidationResult
		Dim sName As String
		Dim xDestinations() As MessageDestination
        Dim sToCache As String = CStr(state)

        sNames = sToCache.Split(";"c)
        sToCache = ""
        X = 0
        ' One slot per ";"-separated piece, kept in order. For example, "ann;bob;" gives 3
        ' entries, the last empty. They are filled in a new array, which then replaces
        ' m_Destinations, so SendMessage never reads a half-filled one.
        ReDim xDestinations(sNames.Length - 1)
        For Each sName In sNames
            sName = Trim(sName)
            xValid = m_Device.ValidateDestination(sName, False)
            xDestinations(X) = New MessageDestination
            xDestinations(X).ShortName = sName
            X = X + 1

            ' Updates are queued without waiting, so they run in order on the UI thread, possibly
            ' after m_Destinations has been replaced.
            BeginInvoke(New delegate_rtbDestination_Update(AddressOf rtbDestination_Update), New Object() {sName, xValid > 0})
        Next
        m_Destinations = xDestinations

		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.rtbDestination_Validate")
		Resume Next
	End Sub

	''' <summary>
	''' Appends one name, joined with "; " after any existing text, and styles just that name:
	''' underline when valid, strikeout when not. With "ann" (length 3) in the box, adding "bob"
	''' gives "ann; bob" with the selection at 5 for 3 characters.
	''' </summary>
	Public Sub rtbDestination_Update(ByVal sText As String, ByVal bValid As Boolean)
		On Error GoTo FuncFail

		Dim iLen As Integer

		iLen = Len(rtbDestination.Text)
		If iLen > 0 Then
			rtbDestination.AppendText("; ")
			iLen = iLen + 2
		End If
		rtbDestination.AppendText(sText)
		rtbDestination.SelectionStart = iLen
		rtbDestination.SelectionLength = Len(sText)
		If bValid Then
			rtbDestination.SelectionFont = New Font(rtbDestination.Font.Name, rtbDestination.Font.Size, FontStyle.Underline)
		Else
			rtbDestination.SelectionFont = New Font(rtbDestination.Font.Name, rtbDestination.Font.Size, FontStyle.Strikeout)
		End If

		' The caret moves to the end with a regular font, so later typing is neither underlined
		' nor struck.
		rtbDestination.SelectionStart = Len(rtbDestination.Text)
		rtbDestination.SelectionLength = 0
		rtbDestination.SelectionFont = New Font(rtbDestination.Font.Name, rtbDestination.Font.Size, FontStyle.Regular)

		' Raised once per validated name, each time with the text built so far.
		RaiseEvent DestinationChanged(rtbDestination.Text, m_Destinations)

		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.rtbDestination_Update")
		Resume Next
	End Sub

	Private Sub Chat_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
		On Error GoTo FuncFail
		' Removes this thread's id from m_ActiveThreads; setting the WithEvents field to Nothing
		' also detaches its event handler.
		SyncLock m_ActiveThreads
			m_ActiveThreads = Replace(m_ActiveThreads, "," & Microsoft.VisualBasic.Right(m_ThreadId, 36) & ",", ",", 1, -1, CompareMethod.Text)
		End SyncLock
		m_Device = Nothing
		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.Chat_Disposed")
		Resume Next
	End Sub

	Private Sub pnlDestination_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlDestination.Paint
		On Error GoTo FuncFail
		Dim p As Pen

		MyBase.OnPaint(e)
		' The paint event's graphics belong to the framework, so they are not disposed here.
		With e.Graphics
			' Draws a solid top border and a dotted line two pixels above the bottom, inset two
			' pixels at each side; each pen is disposed after its line.
			.Clear(Color.White)
			p = New Pen(Color.SlateBlue)
			.DrawLine(p, 0, 0, pnlDestination.Width, 0)
			p.Dispose()
			p = New Pen(Color.FromArgb(&HFF7B9EBD))
			p.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot
			.DrawLine(p, 2, pnlDestination.Height - 2, pnlDestination.Width - 2, pnlDestination.Height - 2)
			p.Dispose()
		End With

		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.pnlDestination_Paint")
		Resume Next
	End Sub

	Private Sub Chat_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
		On Error GoTo FuncFail

		' Stretches the destination box from the end of lDest to two pixels left of btnDest, then
		' repaints the panel's lines.
		rtbDestination.Left = lDest.Right
		rtbDestination.Width = btnDest.Left - rtbDestination.Left - 2
		pnlDestination.Invalidate()

		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.Chat_Resize")
		Resume Next
	End Sub

	Private Sub btnDest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDest.Click
		On Error GoTo FuncFail
		Dim xResult As dbResult
		Dim xEntity As dbPacket

		' Appends each picked peer's ShortName followed by ";", adding a separator first if the
		' text does not end with one, then revalidates the whole list. "ann" plus bob and cy gives
		' "ann;bob;cy;". Picks with an empty Id are skipped.
		xResult = SelectPeers("", Nothing, True)
		If xResult.Success Then
			For Each xEntity In xResult.Entities
				If Microsoft.VisualBasic.Right(rtbDestination.Text, 1) <> ";" Then rtbDestination.Text &= ";"
				If Len(xEntity.Id) > 0 Then
					rtbDestination.Text &= xEntity.Value("ShortName") & ";"
				End If
			Next
			rtbDestination_Leave(Nothing, Nothing)


		End If
		' Focus returns to the message editor whether or not anything was picked.
		msgCreate.Focus()

		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.btnDest_Click")
		Resume Next
	End Sub

	Private Sub msgCreate_EscapePressed(ByVal sender As Object, ByVal e As System.EventArgs) Handles msgCreate.EscapePressed
		On Error GoTo FuncFail
		' Passes the editor's Escape on to the host.
		RaiseEvent EscapePressed(sender, e)
		Exit Sub
FuncFail:
		DealError(Err.Description & " @ ctlMessage.btnDest_Click")
		Resume Next
	End Sub

#End Region

#Region "Types"
	''' <summary>
	''' Used with Invoke and BeginInvoke to reach the UI thread.
	''' </summary>
	Public Delegate Sub delegate_rtbDestination_Update(ByVal sText As String, ByVal bValid As Boolean)
	Public Delegate Sub Delegate_Device_DeviceEvent(ByVal Packet As dbPacket)

	''' <summary>
	''' Only ShortName is filled in this code; the other fields keep their empty defaults.
	''' </summary>
	Public Class MessageDestination
        Public ShortName As String = ""
        Public Name As String = ""
        Public EntityId As String = ""
        Public EntityType As String = ""
	End Class

#End Region
End Class
