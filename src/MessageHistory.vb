' Shows a device's messages or threads in a grid, one page at a time, with optional search and
' collapsible day header rows. Initialize stores the device, applies the saved column layout and
' subscribes to device events. From then on, each page change, view-menu change, search, delete
' and message update or remove event goes through NavPage_TextChanged. It copies the toolbar state
' into fields and queues GetMessages_Async on the thread pool, which queries the device and uses
' BeginInvoke to pass the result to GetMessages_Result on the UI thread. Row Tags hold the message
' packet, an Open=Y/N value for day headers, or Nothing for the status row, and the handlers use
' these to tell the rows apart.
Imports UCClient.dbFields
Imports UCClient

Public Class MessageHistory

    ''' <summary>
    ''' Raised with "Message" and the clicked message packet, or with "NewMessage" and Nothing. The
    ''' host decides what each action does.
    ''' </summary>
    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)
    ''' <summary>
    ''' Semicolon-separated entries of the form "name,displayIndex,width", read by LoadCustom. An
    ''' empty string leaves the designed layout unchanged.
    ''' </summary>
    Public Columns As String = ""

    ' --------------------------------------------------
    ' Initialize
    ' --------------------------------------------------
    Public Sub Initialize(ByVal Device As Interfaces.IDevice)

        ' With On Error GoTo and Resume Next, a failing statement is reported through DealError
        ' and execution carries on at the following line, so later steps still run; every handler
        ' here uses this pattern.
        On Error GoTo PROC_ERR

        m_Device = Device

        ' The grid is cleared and the layout applied before the null check, so Initialize(Nothing)
        ' still leaves an empty grid with the custom columns.
        grdDevice.Rows.Clear()
        LoadCustom()

        If m_Device Is Nothing Then
            Exit Sub
        End If

        ' MessageHistory_Disposed removes this handler again; the call after it loads the first
        ' page with the current toolbar settings.
        AddHandler m_Device.DeviceEvent, AddressOf Device_DeviceEvent

        ' Load initial messages
        NavPage_TextChanged(Nothing, Nothing)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MessageHistory.Initialize2")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' Redraw: Complete redraw
    ' --------------------------------------------------
    Private Sub Redraw(ByVal Packet As dbPacket)

        ' Rebuilds every row from the packet's sub-packets, in the order the device returned them,
        ' and inserts a header row wherever a message's calendar day differs from the row above.
        On Error GoTo PROC_ERR

        Dim iRow As Integer

        Dim dTopDate As Date
        Dim dRowDate As Date
        Dim sRowDate As String

        Dim sRowText As String
        Dim xMessage As dbPacket

		' Sentinel day, so the first message normally opens a header. Example: messages at 10:00
		' and 15:00 on one day and 09:00 the next give header, two lines, header, one line.
		dTopDate = #1/1/1999#

        ' These styles are rebuilt from the grid default on each redraw. White and black selection
        ' colours keep group and unread rows from showing a highlight.
        StyleGroup = New DataGridViewCellStyle(grdDevice.DefaultCellStyle)
        StyleGroup.Font = New Font(StyleGroup.Font, FontStyle.Bold)
		StyleGroup.SelectionBackColor = Color.White
        StyleGroup.SelectionForeColor = Color.Black
        StyleGroup.Alignment = DataGridViewContentAlignment.BottomLeft

        StyleNew = New DataGridViewCellStyle(grdDevice.DefaultCellStyle)
        StyleNew.Font = New Font(StyleNew.Font, FontStyle.Italic)
		StyleNew.SelectionBackColor = Color.White
		StyleNew.SelectionForeColor = Color.Black

        grdDevice.Rows.Clear()

		' m_TopDate holds the day of the topmost group.
		m_TopDate = CType(Packet.Value("#1\Sent", "00:00:00"), Date).Date
        ' An empty packet leaves only the cleared grid; GetMessages_Result calls Redraw only when
        ' entities exist.
        If Packet.Count = 0 Then
            Exit Sub
        End If

		For Each xMessage In Packet.SubPackets
            ' A missing Sent value falls back to midnight, so the message is still placed under a
            ' day header.
            dRowDate = CType(xMessage.Value("Sent", "00:00:00"), Date)

            If dTopDate <> dRowDate.Date Then
                sRowDate = gTranslate.TranslateDateTime(dRowDate, True)

                ' Column 0 gets the open-tree image and column 1 the translated date; the message
                ' columns stay empty on header rows.
                iRow = grdDevice.Rows.Add(My.Resources.TreeOpen, sRowDate)
                grdDevice.Rows(iRow).Height = RowHeightGroup
                grdDevice.Rows(iRow).DefaultCellStyle = StyleGroup
    			' The Open value marks this as a header row. Grid_CellMouseClick flips it between
    			' Y and N to hide or show the rows below.
    			grdDevice.Rows(iRow).Tag = New dbValues("Open=Y")
                dTopDate = dRowDate.Date
			End If

            sRowText = xMessage.Value("Body", Nothing)
            ' Marker pairs in the body are shown as * and _. Every occurrence is replaced,
            ' case-insensitively.
            sRowText = Replace(sRowText, "#BD0#", "*", 1, -1, CompareMethod.Text)
            sRowText = Replace(sRowText, "#BD1#", "*", 1, -1, CompareMethod.Text)
            sRowText = Replace(sRowText, "#UL0#", "_", 1, -1, CompareMethod.Text)
            sRowText = Replace(sRowText, "#UL1#", "_", 1, -1, CompareMethod.Text)

            ' Messages whose creator ShortName matches the signed-in user show the translated
            ' "Me". With no user, each row shows the creator's Name.
            If (Not gSession.User Is Nothing) AndAlso (gSession.User.Value("ShortName", Nothing) = xMessage.Value("CreateUser\ShortName", Nothing)) Then
                iRow = grdDevice.Rows.Add(Resources.GetPicture("Message16"), QT("Me", False, "", ""), sRowText, NiceDateTime(dRowDate.TimeOfDay, False))
            Else
                iRow = grdDevice.Rows.Add(Resources.GetPicture("Message16"), xMessage.Value("CreateUser\Name", Nothing), sRowText, NiceDateTime(dRowDate.TimeOfDay, False))
            End If
            ' Unread messages use the italic style, with the icon centred in column 0.
            If IsTrue(xMessage.Value("Unread", Nothing)) Then
                grdDevice.Rows(iRow).DefaultCellStyle = StyleNew
                grdDevice.Rows(iRow).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
            ' The Tag holds the message packet itself, which the content-click and delete handlers
            ' read back.
            grdDevice.Rows(iRow).Height = RowHeightLine
            grdDevice.Rows(iRow).Tag = xMessage
        Next

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MessageHistory.Redraw")
        Resume Next

    End Sub

    Private Delegate Sub Delegate_RowFadeIn2(ByVal iFade As Integer, ByVal Row As DataGridViewRow)
    ''' <summary>
    ''' Runs on a worker thread and posts eleven fade steps, 0 to 100 in tens, to the UI thread 100
    ''' ms apart, so the fade lasts about a second. It stops once the control is disposed.
    ''' </summary>
    Private Sub RowFadeIn(ByVal state As Object)
        On Error GoTo PROC_ERR
        Dim i As Integer
        For i = 0 To 100 Step 10
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New Delegate_RowFadeIn2(AddressOf RowFadeIn2), i, CType(state, DataGridViewRow))
            System.Threading.Thread.Sleep(100)
        Next
PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.RowFadeIn")
        Resume Next
    End Sub

    Private Sub RowFadeIn2(ByVal iFade As Integer, ByVal Row As DataGridViewRow)
        On Error GoTo PROC_ERR
        ' Converts a percentage to a grey level: 0 gives 255 (white), 50 gives 127.5, which rounds
        ' to 128, and 100 gives 0 (black).
        iFade = 255 - (iFade * 2.55)
        Row.DefaultCellStyle.ForeColor = Color.FromArgb(iFade, iFade, iFade)
PROC_EXIT:
        Exit Sub
PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.RowFadeIn2")
        Resume Next
    End Sub

    ' --------------------------------------------------
    ' Device events
    ' --------------------------------------------------
    Private Delegate Sub Delegate_DeviceEvent(ByVal Packet As dbPacket)
    Private Sub Device_DeviceEvent(ByVal xValues As dbPacket)

        On Error GoTo PROC_ERR

        ' The event name is matched case-insensitively; only message updates and removals reload
        ' the list, and every other event is ignored.
        Select Case UCase(xValues.Value("Event", Nothing))

            Case "MESSAGEUPDATE", "MESSAGEREMOVE"
                ' The device may raise events off the UI thread. The handler posts itself back
                ' with BeginInvoke so the reload touches the controls on the UI thread.
                If InvokeRequired Then
                    BeginInvoke(New Delegate_DeviceEvent(AddressOf Device_DeviceEvent), xValues)
                    Exit Sub
                End If
                NavPage_TextChanged(Nothing, Nothing)

        End Select

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.Device_DeviceEvent")
        Resume Next

    End Sub

    Private Sub Nav_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NavLeft.Click, NavRight.Click

        On Error GoTo PROC_ERR

        ' The two buttons are told apart by control name. Writing NavPage.Text raises TextChanged,
        ' which does the loading; going left from page 1 writes 0, which is then corrected to 1.
        If sender.name = "NavLeft" Then
			NavPage.Text = Val(NavPage.Text) - 1
		Else
			NavPage.Text = Val(NavPage.Text) + 1
		End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.Nav_Click")
        Resume Next

    End Sub

    Private Sub NavPage_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles NavPage.TextChanged

        On Error GoTo PROC_ERR

        If m_Device Is Nothing Then
            Exit Sub
        End If

		' Val gives 0 for empty or non-numeric text, so any page below 1 is rewritten as 1. That
		' write raises TextChanged again, and the second call performs the single load.
		If Val(NavPage.Text) < 1 Then
			NavPage.Text = 1
			Exit Sub
		End If

        ' Gather new messages
        m_Page = Val(NavPage.Text)
        ' The italic font marks the placeholder prompt, so in that state the search is treated as
        ' empty.
        m_Search = IIf(tsSearch.Font.Italic, "", tsSearch.Text)
        m_IsThreads = tsThreads.Checked
		m_IsLast = tsShowLast.Checked
        ' A status row saying "Loading..." appears at once. It passes no load number, so the
        ' staleness check in GetMessages_Result never skips it.
        GetMessages_Result(New dbResult("FAILURE", "", QT("Loading", False, "", "") & "..."))
		' Each load is numbered: a result that a later load has overtaken is not shown.
		m_Loads += 1
		' The state array holds page, raw search text and load number. The worker reads only index
		' 2; it takes page and search from the fields set above.
		ThreadPool.QueueUserWorkItem(AddressOf GetMessages_Async, New Object() {Val(NavPage.Text), tsSearch.Text, m_Loads})

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.NavPage_TextChanged")
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread and builds the filter from m_Search, m_IsThreads, m_IsLast and
    ''' m_Page.
    ''' </summary>
    Private Sub GetMessages_Async(ByVal state As Object)

        On Error GoTo PROC_ERR

		Dim res As New dbResult()
		Dim xFilter As New dbFilter()

		' A non-empty search matches Body with the LIKE operator; otherwise the filter asks for
		' All.
		If Len(m_Search) > 0 Then
			xFilter.Value("Body", Nothing) = m_Search
			xFilter.SubPacket("Body", False).Attribute("Operator", Nothing) = "LIKE"
		Else
			xFilter.Value("All", Nothing) = "1"
		End If

        If m_IsThreads Then
	        ' The thread view passes -50 instead of 50 when tsShowLast is checked. The plain
	        ' message view always passes -50.
	        res = m_Device.GetThreads(xFilter, IIf(m_IsLast, -50, 50), m_Page)
		Else
            res = m_Device.GetMessages(xFilter, -50, m_Page)
		End If

        ' Skips BeginInvoke on a disposed control and hands back the load number taken from
        ' state(2).
        If Not IsDisposed Then
            BeginInvoke(New Delegate_GetMessages_Result(AddressOf GetMessages_Result), res, state(2))
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.GetMessages_Async")
        Resume Next

    End Sub

    Private Delegate Sub Delegate_GetMessages_Result(ByVal res As dbResult, ByVal nLoad As Integer)
    Private Sub GetMessages_Result(ByVal res As dbResult, Optional ByVal nLoad As Integer = 0)

        On Error GoTo PROC_ERR

        ' A result from an older request is dropped. Example: loads 3 and 4 are queued and 3
        ' returns after 4; m_Loads is 4, so load 3 is discarded. Calls with nLoad 0 always pass.
        If nLoad > 0 AndAlso nLoad <> m_Loads Then Exit Sub
        Dim iRow As Integer

        If res.Success Then
            ' A successful result with no entities gets a "No records to display" Description and
            ' falls through to the status row.
            If res.Entities.Count > 0 Then
                Redraw(res.Entities.Packet)
                Exit Sub
            Else
                res.Packet.Value("Description", Nothing) = QT("No records to display", False, "", "")
            End If
        End If

        grdDevice.Rows.Clear()
        ' The status row has a blank image, an empty name and the result's ErrorText. Its Tag is
        ' Nothing, so the click, hover and delete handlers ignore it.
        iRow = grdDevice.Rows.Add(My.Resources.Blank1, "", res.ErrorText)
        grdDevice.Rows(iRow).Height = 40
        grdDevice.Rows(iRow).DefaultCellStyle.SelectionBackColor = Color.White
        grdDevice.Rows(iRow).Tag = Nothing
		Exit Sub

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.GetMessages_Async")
        Resume Next

    End Sub

    Private Sub MessageHistory_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

        On Error GoTo PROC_ERR

        ' Unsubscribing stops the device from calling into a disposed control; clearing m_Device
        ' also makes later NavPage_TextChanged calls exit early.
        If m_Device IsNot Nothing Then
            RemoveHandler m_Device.DeviceEvent, AddressOf Device_DeviceEvent
            m_Device = Nothing
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MessageHistory_Disposed")
        Resume Next

    End Sub

    Private Sub Grid_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdDevice.CellMouseClick

        On Error GoTo PROC_ERR

        Dim bOpened As Boolean
        Dim rect As Rectangle
        Dim xValues As dbPacket

        ' Clicks on the column header row arrive with index -1.
        If e.RowIndex < 0 Then
            Exit Sub
        End If

        xValues = grdDevice.Rows(e.RowIndex).Tag

        If e.Button = Windows.Forms.MouseButtons.Left Then

            ' Only column 0 of a header row toggles. Message packets have no Open value, so they
            ' reach the final Else and exit.
            If e.ColumnIndex = 0 Then
                If xValues Is Nothing Then
                    Exit Sub
                End If

				If xValues.Value("Open", Nothing) = "Y" Then
					' The highlighted image is used because the pointer is still over the cell.
					grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosedHi
                    xValues.Value("Open", Nothing) = "N"
                    bOpened = False
                ElseIf xValues.Value("Open", Nothing) = "N" Then
					grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpenHi
                    xValues.Value("Open", Nothing) = "Y"
                    bOpened = True
                Else
                    Exit Sub
                End If

                ' Hides or shows rows below the header until the next row that has an Open value,
                ' which is the next header. The "@@@" default tells a missing key apart from any
                ' real value.
                For i = e.RowIndex + 1 To grdDevice.RowCount - 1
                    xValues = grdDevice.Rows(i).Tag
                    If xValues.Value("Open", "@@@") <> "@@@" Then Exit For
                    grdDevice.Rows(i).Visible = bOpened
                Next
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' The right-click selects the row so tsDelete acts on it.
            grdDevice.Rows(e.RowIndex).Selected = True
            rect = grdDevice.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, True)
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.Grid_CellMouseClick")
        Resume Next

    End Sub

    Private Sub Grid_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDevice.CellMouseEnter

        On Error GoTo PROC_ERR

        Dim xValues As dbPacket

        If e.RowIndex < 0 Then
            Exit Sub
        End If

        xValues = grdDevice.Rows(e.RowIndex).Tag
        ' Hovering swaps a header's tree icon for its highlighted form, which Grid_CellMouseLeave
        ' restores.
        If e.ColumnIndex = 0 Then
            If xValues Is Nothing Then
                Exit Sub
            ElseIf xValues.Value("Open", Nothing) = "Y" Then
                grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpenHi
            ElseIf xValues.Value("Open", Nothing) = "N" Then
                grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosedHi
            End If
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Grid_CellMouseEnter")
        Resume Next

    End Sub

    Private Sub Grid_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDevice.CellMouseLeave

        On Error GoTo PROC_ERR

        Dim xValues As dbPacket

        If e.RowIndex < 0 Then
            Exit Sub
        End If

        xValues = grdDevice.Rows(e.RowIndex).Tag
        If xValues Is Nothing Then
            Exit Sub
        End If

        If e.ColumnIndex = 0 Then
            If xValues.Value("Open", Nothing) = "Y" Then
                grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpen
            ElseIf xValues.Value("Open", Nothing) = "N" Then
                grdDevice.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosed
            End If
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  Grid_CellMouseLeave")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' Translate
    ' --------------------------------------------------
    Public Sub Translate()

        On Error GoTo PROC_ERR

        FenviLor.Translate(Me)
		FenviLor.Translate(Navigation)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  MessageHistory.Translate")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' LoadCustom
    ' --------------------------------------------------
    Public Sub LoadCustom()

        On Error GoTo PROC_ERR

        Dim sColumn As String
        Dim sParts() As String
        Dim xColumn As DataGridViewColumn

		' Example: "colA,2,-1;colB,0,120" hides colA and moves it to display index 2, and gives
		' colB a width of 120. Index 0 is not applied because only values above 0 are used. A
		' width of 5 becomes 10, and -2 makes the column visible again.
		For Each sColumn In Columns.Split(";")
			If Len(sColumn) = 0 Then Continue For

			sParts = sColumn.Split(",")
			xColumn = grdDevice.Columns(sParts(0))
			If xColumn Is Nothing Then Continue For

			If Val(sParts(2)) = -1 Then
				xColumn.Visible = False
		    ElseIf Val(sParts(2)) = -2 Then
			    xColumn.Visible = True
			Else
				xColumn.Width = Math.Max(Val(sParts(2)), 10)
		    End If

			If Val(sParts(1)) > 0 Then
				xColumn.DisplayIndex = Val(sParts(1))
			End If
		Next

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.LoadCustom")
        Resume Next

    End Sub

    Private Sub grdDevice_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdDevice.CellMouseDown
        ' Records the button so CellContentClick, which does not report it, can ignore right
        ' presses.
        m_Button = e.Button
    End Sub

    Private Sub grdDevice_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdDevice.CellContentClick

        On Error GoTo PROC_ERR

		Dim xMessage As dbPacket

        ' Header rows carry an Open value and the status row has no Tag, so only valid message
        ' rows raise DoAction.
        If e.RowIndex < 0 OrElse m_Button = MouseButtons.Right Then
            Exit Sub
        End If

		xMessage = grdDevice.Rows(e.RowIndex).Tag
		If xMessage Is Nothing Then
            Exit Sub
        ElseIf Not xMessage.Valid() Then
            Exit Sub
        ElseIf Len(xMessage.Value("Open", Nothing)) > 0 Then
            Exit Sub
        End If

        ' Show Dialog
        RaiseEvent DoAction("Message", xMessage)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.grdDevice_CellContentClick")
        Resume Next

    End Sub

    Private Sub tsNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsNew.Click

        On Error GoTo PROC_ERR

        RaiseEvent DoAction("NewMessage", Nothing)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.tsNew_Click")
        Resume Next

    End Sub

    Private Sub ViewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsMessages.Click, tsThreads.Click, tsShowFirst.Click, tsShowLast.Click

        On Error GoTo PROC_ERR

		Select Case UCase(sender.name)
            Case "TSTHREADS"
				' Each pair of menu items acts like a radio pair: checking one sets its partner to
				' the opposite. The Show submenu is enabled only in the thread view, and the list
				' then reloads.
				tsMessages.Checked = Not tsThreads.Checked
            Case "TSMESSAGES"
				tsThreads.Checked = Not tsMessages.Checked
            Case "TSSHOWFIRST"
				tsShowLast.Checked = Not tsShowFirst.Checked
            Case "TSSHOWLAST"
				tsShowFirst.Checked = Not tsShowLast.Checked
        End Select

        ShowToolStripMenuItem.Enabled = tsThreads.Checked
        NavPage_TextChanged(Nothing, Nothing)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.ViewToolStripMenuItem_Click")
        Resume Next

    End Sub

    Private Sub MessageHistory_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        On Error GoTo PROC_ERR

        ' The search box follows the control width, leaving 182 pixels for the other toolbar
        ' items.
        tsSearch.Width = Me.Width - 182

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.Resize")
        Resume Next

    End Sub

    Private Sub Search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButton1.Click

        On Error GoTo PROC_ERR

        ' A new search starts at page 1 (writing "0" loads page 1 once, see NavPage_TextChanged).
        NavPage.Text = 0

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.Search_Click")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' Search GotFocus
    ' --------------------------------------------------
    Private Sub tsSearch_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSearch.Enter

        On Error GoTo PROC_ERR

        ' On entry, the italic placeholder is cleared and regular black text is restored.
        If tsSearch.Font.Italic Then
            tsSearch.Font = New System.Drawing.Font(tsSearch.Font, FontStyle.Regular)
            tsSearch.ForeColor = Color.Black
            tsSearch.Text = ""
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  PresenceList.tsSearch_Enter")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' Search LostFocus
    ' --------------------------------------------------
    Private Sub tsSearch_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSearch.Leave

        On Error GoTo PROC_ERR

        ' When the box is left empty, the italic grey prompt comes back, and NavPage_TextChanged
        ' reads that as no search.
        If Len(tsSearch.Text) = 0 Then
            tsSearch.Font = New System.Drawing.Font(tsSearch.Font, FontStyle.Italic)
            tsSearch.ForeColor = System.Drawing.Color.LightGray
            tsSearch.Text = FenviLor.Translate("(Enter search text)", False, "", "")
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  PresenceList.tsSearch_Leave")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' EnterKey Search
    ' --------------------------------------------------
    Private Sub tsSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tsSearch.KeyPress
        On Error GoTo PROC_ERR

		' Enter runs the search; setting Handled keeps the carriage return out of the text box.
		If e.KeyChar = vbCr Then
            Search_Click(Nothing, Nothing)
            e.Handled = True
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  PresenceList.tsSearchOrGrid_KeyPress")
        Resume Next

    End Sub

    Private Sub tsDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsDelete.Click

        On Error GoTo PROC_ERR

		Dim res As dbResult
		Dim xMessage As dbPacket

		' Acts only on the first selected row and ignores headers and the status row.
		If grdDevice.SelectedRows.Count = 0 Then
			Exit Sub
		ElseIf grdDevice.SelectedRows(0).Index < 0 Then
            Exit Sub
        End If

		xMessage = grdDevice.SelectedRows(0).Tag
        If xMessage Is Nothing Then
            Exit Sub
        ElseIf Not xMessage.Valid() Then
            Exit Sub
        ElseIf Len(xMessage.Value("Open", Nothing)) > 0 Then
            Exit Sub
        End If

		' The thread view deletes by the row's ThreadMessageId and the message view by the packet
		' Id. The list reloads whatever the result.
		If m_IsThreads Then
            res = m_Device.Delete("THREAD", xMessage.Value("ThreadMessageId", Nothing))
        Else
			res = m_Device.Delete("MESSAGE", xMessage.Id)
		End If

		NavPage_TextChanged(Nothing, Nothing)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ MessageHistory.tsDelete_Click")
        Resume Next

    End Sub

    ' --------------------------------------------------
    ' Members
    ' --------------------------------------------------
	Private m_Device As Interfaces.IDeviceMessaging = Nothing
	Private m_Fields As New dbFields()

	Private m_TopDate As Date = #1/1/1999#
	Private m_Page As Integer = 0
	Private m_Search As String = ""
	''' <summary>
	''' Incremented for each load started; GetMessages_Result compares results against it.
	''' </summary>
	Private m_Loads As Integer
	' The button of the last press on the grid. Mono raises CellContentClick for any button, so a
	' right-click that selects a row would also open its message.
	Private m_Button As MouseButtons
	''' <summary>
	''' Both start True, so the first load shows threads with tsShowLast's paging value.
	''' </summary>
	Private m_IsThreads As Boolean = True
	Private m_IsLast As Boolean = True

	Private StyleGroup As DataGridViewCellStyle
	Private StyleNew As DataGridViewCellStyle
	''' <summary>
	''' Row heights in pixels for day headers and message rows.
	''' </summary>
	Private Const RowHeightGroup As Integer = 28
	Private Const RowHeightLine As Integer = 22

End Class
