' Shows call or connection history in one of three grids, grouping entries under a bold row for
' each date, and lets the user dial, open or create a contact, play a recording or show a call
' from a row. One of three Initialize overloads picks the grid and the data source: a filtered
' monitor on CONNECTIONHISTORY, a telephony device's call list, or a single packet drawn once.
' Page loads start in NavPage_TextChanged, fetch on a thread-pool thread in GetCalls_Async, and
' come back through GetCalls_Result to Redraw, which fills the grid and keeps each entry's packet
' in its row Tag. Live additions arrive through Connections_Update, which inserts a row under the
' top date header and fades its text in. Each Initialize first calls CallHistory_Disposed to end
' the previous monitor and detach the previous device handler.
Imports UCClient

Public Class CallHistory

    ''' <summary>
    ''' Column layout read by LoadCustom: entries are separated by ';' and each is
    ''' 'ColumnName,DisplayIndex,Width'. A width of -1 hides the column, -2 shows it, and any other
    ''' width is raised to at least 10. The empty default changes nothing.
    ''' </summary>
    Public Columns As String = ""

    Private m_Device As UCClient.Interfaces.IDeviceTelephony = Nothing
    Private m_LocalTel As String
    Private m_Type As String     ' Must be "CALL", "DEVICE" or "CONNECTION"
    ''' <summary>
    ''' Filter for filter-mode loads. ConfigureFilter replaces its XML in place, so this same object
    ''' stays the one returned by the Filter property.
    ''' </summary>
    Private m_Filter As dbFilter
    ''' <summary>
    ''' Starts as ModePacket and is changed only by the filter and device overloads of Initialize.
    ''' GetCalls_Async uses it to pick the source, and the packet overload hides navigation only
    ''' while it is still ModePacket.
    ''' </summary>
    Private m_Mode As Integer = ModePacket
    ''' <summary>
    ''' Field list sent with every filter-mode page request; set by the filter overload of
    ''' Initialize.
    ''' </summary>
    Private m_Fields As New dbFields
    ''' <summary>
    ''' Date of the entry at the top of the grid. Connections_Update compares a new entry's date
    ''' with it to decide whether a date header is needed. While it still holds this start value,
    ''' that method clears the grid before its first insert.
    ''' </summary>
    Private m_TopDate As Date = #1/1/1999#
    ''' <summary>
    ''' Id of the live monitor opened by the filter overload of Initialize. CallHistory_Disposed
    ''' ends it when non-empty and then blanks it, so it is ended only once.
    ''' </summary>
    Private m_MonitorId As Object = "*"
    ''' <summary>
    ''' Set when a page load starts and cleared by GetCalls_Async after it posts its result.
    ''' </summary>
    Private m_Busy As Boolean
    ''' <summary>
    ''' Page last requested. NavPage_TextChanged uses it to ignore a repeated TextChanged for the
    ''' same page.
    ''' </summary>
    Private m_Page As Integer
    ''' <summary>
    ''' Counts page loads. Each load carries its number, so GetCalls_Result can drop results from
    ''' loads that a newer one has replaced.
    ''' </summary>
    Private m_Loads As Integer
    ''' <summary>
    ''' The button of the last press on the grid. Mono raises CellContentClick for any button, so a
    ''' right-click that opens the menu would also dial or create a contact.
    ''' </summary>
    Private m_Button As MouseButtons

    ''' <summary>
    ''' The grid in use: grdCalls, grdConnection or grdDevice. Because it is WithEvents, the Handles
    ''' m_Grid clauses follow whichever grid is assigned here.
    ''' </summary>
    Private WithEvents m_Grid As DataGridView = Nothing
    ''' <summary>
    ''' Bold header style for date rows. It is rebuilt on each Redraw from the current grid's
    ''' default style and reused by Connections_Update.
    ''' </summary>
    Private StyleGroup As DataGridViewCellStyle

    Private Const ModePacket As Integer = 0     ' Used when just putting a Packet into the object. No navigation
    Private Const ModeFilter As Integer = 1 ' When using a Filter = Connections
    Private Const ModeDevice As Integer = 2 ' When using a Device = Calls 

    ''' <summary>
    ''' Date header rows are drawn taller than entry rows.
    ''' </summary>
    Private Const RowHeightGroup As Integer = 28
    Private Const RowHeightLine As Integer = 22

    Public Event PageChanged()

    ''' <summary>
    ''' Delegates used with BeginInvoke to move work from other threads onto the UI thread.
    ''' </summary>
    Private Delegate Sub Delegate_DeviceEvent(ByVal Packet As dbPacket)
    Private Delegate Sub Delegate_GetCalls_Result(ByVal res As dbResult, ByVal nLoad As Integer)
    Private Delegate Sub Delegate_RowFadeIn2(ByVal iFade As Integer, ByVal Row As DataGridViewRow)


    ''' <summary>
    ''' Sets up filter mode. Only "CONNECTION" keeps its own type and grid; every other sType
    ''' becomes "CALL" and uses grdCalls, though the original sType still picks the branch in the
    ''' Select below.
    ''' </summary>
    Public Sub Initialize(ByVal sType As String, ByVal Filter As dbFilter)
        On Error GoTo DoError

        ' Used here as a reset: it ends any earlier monitor and device handler before this
        ' instance is pointed at new data.
        CallHistory_Disposed(Nothing, Nothing)

        m_Mode = ModeFilter
        m_Type = sType
        m_Device = Nothing

        grdDevice.Visible = False
        grdDevice.Rows.Clear()
        If UCase(sType) = "CONNECTION" Then
            m_Grid = grdConnection
            grdConnection.Visible = True
            grdCalls.Visible = False
        Else
            m_Type = "CALL"
            m_Grid = grdCalls
            grdCalls.Visible = True
            grdConnection.Visible = False
        End If
        ' Applies the Columns layout to the grid just chosen, so it must follow the m_Grid
        ' assignment.
        LoadCustom()

        m_Filter = Filter

        ' CALLHISTORY fetches once and draws the result at once. The other cases open a monitor
        ' whose ADD events reach Connections_Update. The last branch also asks for
        ' CallerContact\Tel, which Redraw and Connections_Update compare for internal calls.
        Select Case UCase(sType)
            Case "CALLHISTORY"
                m_Fields = New dbFields("Start,Direction,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CalledContact\Id,CalledContact\Name,CallHistory\DurationTotal,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded")
                Dim res As dbResult = gSession.dbGet("CONNECTIONHISTORY", m_Filter, m_Fields, New dbSorts("Start", True))
                Redraw(res.Packet.SubPacket("Entities"))

            Case "CALLCONNECTION"
                m_Fields = New dbFields("Start,Direction,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CalledContact\Id,CalledContact\Name,CallHistory\DurationTotal,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded")
                m_MonitorId = "*"
                Dim Result As dbResult = gSession.dbMonitor("CONNECTIONHISTORY", m_MonitorId, m_Filter, , m_Fields, , , New Delegate_Event(AddressOf Connections_Update))

            Case Else
                m_Fields = New dbFields("Start,Direction,DurationTotal,ContactTel,CallHistoryId,CallerContact\Id,CallerContact\Name,CallerContact\Tel,CalledContact\Id,CalledContact\Name,CallHistory\CallerTel,CallHistory\CalledTel,CallHistory\Missed,CallHistory\Recorded")
                m_MonitorId = "*"
                Dim Result As dbResult = gSession.dbMonitor("CONNECTIONHISTORY", m_MonitorId, m_Filter, , m_Fields, , , New Delegate_Event(AddressOf Connections_Update))

        End Select

        ' Passing Nothing as sender skips the same-page check, so the current page is always
        ' loaded.
        NavPage_TextChanged(Nothing, Nothing)

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Initialize")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets up device mode: the device's call list is paged through GetCalls, and its DeviceEvent
    ''' feeds live changes. The device grid is cleared and shown before the Nothing check, so a
    ''' Nothing device leaves an empty grid with no handler and no load.
    ''' </summary>
    Public Sub Initialize(ByVal Device As UCClient.Interfaces.IDevice)
        On Error GoTo DoError

        CallHistory_Disposed(Nothing, Nothing)

        m_Mode = ModeDevice
        m_Device = Device
        m_Type = "DEVICE"

        grdCalls.Visible = False
        grdCalls.Rows.Clear()

        grdConnection.Visible = False
        grdConnection.Rows.Clear()

        m_Grid = grdDevice
        grdDevice.Rows.Clear()
        grdDevice.Visible = True
        LoadCustom()

        If m_Device Is Nothing Then Exit Sub
        ' The device's own number. Redraw and Connections_Update compare it with CallerContact\Tel
        ' to tell which side of an internal call is local.
        m_LocalTel = Device.GetProperty("Data").Value("CurrentTel")
        ' Attached once here and removed in CallHistory_Disposed, which the next Initialize calls,
        ' so handlers do not pile up when the control is set up again.
        AddHandler m_Device.DeviceEvent, AddressOf Device_DeviceEvent
        NavPage_TextChanged(Nothing, Nothing)

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Initialize2")
        Resume Next
    End Sub


    ''' <summary>
    ''' Draws a given packet once, with no fetching. As in the filter overload, any sType other than
    ''' "CONNECTION" becomes "CALL".
    ''' </summary>
    Public Sub Initialize(ByVal sType As String, ByVal Packet As UCClient.dbPacket)
        On Error GoTo DoError

        CallHistory_Disposed(Nothing, Nothing)

        m_Type = sType
        m_Device = Nothing
        grdDevice.Visible = False
        grdDevice.Rows.Clear()
        If UCase(sType) = "CONNECTION" Then
            m_Grid = grdConnection
        Else
            m_Type = "CALL"
            m_Grid = grdCalls
        End If
        LoadCustom()
        m_Grid.Visible = True

        Redraw(Packet)

        ' This overload does not set m_Mode. Navigation is therefore hidden only if neither other
        ' overload has run on this control; otherwise the earlier mode remains.
        If m_Mode = ModePacket Then
            Navigation.Visible = False
            m_Grid.Dock = DockStyle.Fill
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Initialize3")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reloads the current page through the same path as a page change.
    ''' </summary>
    Public Sub Redraw()
        On Error GoTo DoError

        NavPage_TextChanged(Nothing, Nothing)

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Redraw")
        Resume Next
    End Sub

    ''' <summary>
    ''' Clears the grid and rebuilds it from the entity list. A bold header row goes in each time
    ''' the Start date differs from the previous entry's, followed by one entry row whose Tag holds
    ''' the entity packet. Entries are taken in the order given, so headers fall correctly only for
    ''' a list ordered by Start. For example, 10:00 and 09:00 on one day and 17:00 the day before
    ''' give header, row, row, header, row.
    ''' </summary>
    Private Sub Redraw(ByVal Packet As dbPacket)
        On Error GoTo DoError

        Dim bMissed As Boolean
        Dim bRecorded As Boolean
        Dim iRow As Integer
        ' Sentinel that real entry dates do not match, so the first entry opens a header.
        Dim LastDate As Date = #1/1/1999#

        StyleGroup = New DataGridViewCellStyle(m_Grid.DefaultCellStyle)
        StyleGroup.Font = New Font(StyleGroup.Font, FontStyle.Bold)
        StyleGroup.SelectionBackColor = Color.White
        StyleGroup.SelectionForeColor = Color.Black
        StyleGroup.Alignment = DataGridViewContentAlignment.BottomLeft

        m_Grid.Rows.Clear()

        ' Set before the empty check, so Connections_Update can compare live additions with the
        ' first (top) entry's date.
        m_TopDate = CDate(Packet.Value("#1\Start", "00:00:00")).Date
        If Packet.Count = 0 Then Exit Sub

        Dim xConn As UCClient.dbPacket
        For Each xConn In Packet.SubPackets

            ' Has the date changed?
            Dim D As Date = CDate(xConn.Value("Start", "00:00:00"))
            If LastDate <> D.Date Then
                ' Header rows fill only the first three cells: tree icon, blank and date text.
                ' Their Tag carries an Open value, which the expand, collapse and hover handlers
                ' test.
                iRow = m_Grid.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, gTranslate.TranslateDateTime(D, True))
                m_Grid.Rows(iRow).Height = RowHeightGroup
                m_Grid.Rows(iRow).DefaultCellStyle = StyleGroup
                m_Grid.Rows(iRow).Tag = New dbValues("Open=Y")

                LastDate = D.Date
            End If

            bMissed = IsTrue(xConn.Value("CallHistory\Missed", Nothing))

            Dim sDescription As String = ""
            Dim sAction As String = ""
            Dim sLocal As String = ""

            bRecorded = IsTrue(xConn.Value("CallHistory\Recorded", Nothing))
            ' The recording column is shown as soon as any entry is recorded; nothing here hides
            ' it again.
            If bRecorded And (m_Grid.Columns(1).Visible = False) Then m_Grid.Columns(1).Visible = True

            ' Only the first letter of Direction counts. sAction picks the icon and label,
            ' sDescription picks the remote party whose Tel, name and Id are used, and sLocal
            ' names the own side. For example, "Out" with Missed true gives "No ans" and "Called",
            ' so the dial number comes from CallHistory\CalledTel.
            Select Case UCase(Mid(xConn.Value("Direction", Nothing), 1, 1))
                Case "I" ' Direction in of connection (customer -> local)

                    sAction = IIf(bMissed, "Missed", "In")
                    sDescription = "Caller"
                    sLocal = "Called"

                Case "O" ' Direction out of connection (customer <- local)

                    sAction = IIf(bMissed, "No ans", "Out")
                    sDescription = "Called"
                    sLocal = "Caller"

                ' For an internal call, the remote side is found by comparing the caller's Tel
                ' with the row's own number: ContactTel for connections, the device's number for
                ' devices. For the "CALL" type neither branch runs, so sDescription stays empty.
                Case Else ' Direction internal of connection (local -> local)

                    sAction = IIf(bMissed, "No ans", "Int")
                    If m_Type = "CONNECTION" Then
                        If xConn.Value("CallerContact\Tel", Nothing) = xConn.Value("ContactTel", Nothing) Then
                            sDescription = "Called"
                            sLocal = "Caller"
                        Else
                            sDescription = "Caller"
                            sLocal = "Called"
                        End If
                    ElseIf m_Type = "DEVICE" Then
                        If xConn.Value("CallerContact\Tel", Nothing) = m_LocalTel Then
                            sDescription = "Called"
                            sLocal = "Caller"
                        Else
                            sDescription = "Caller"
                            sLocal = "Called"
                        End If
                    End If
            End Select

            ' Reset so that a row that fails to add is not tagged. Since the first entry always
            ' opens a header at index 0, a real entry row never has index 0.
            iRow = 0

            Dim CommandDisplay As String = QT(sAction)

            Dim sCustName As String

            ' Each type has its own column order. CONNECTION shows the row's own number, then the
            ' remote party. DEVICE shows number, name, duration, then action. CALL shows caller
            ' and called side by side.
            If m_Type = "CONNECTION" Then
                iRow = m_Grid.Rows.Add(GetPicture("Direction" & sAction), If(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), xConn.Value("ContactTel", Nothing), xConn.Value("CallHistory\" & sDescription & "Tel", Nothing) & "  " & xConn.Value(sDescription & "Contact\Name", Nothing), CommandDisplay, gTranslate.TranslateDuration(Val(xConn.Value("DurationTotal", Nothing))))

            ElseIf m_Type = "DEVICE" Then
                Dim Tel As String = xConn.Value("CallHistory\" & sDescription & "Tel", Nothing)
                sCustName = xConn.Value(sDescription & "Contact\Name", QT("(Unknown)"))
                ' A cached contact's DisplayName wins over the name stored in history. The cached
                ' packet is kept under Data for the click handler and the context menu.
                Dim xContact As dbPacket = ContactCacheGet(Tel)
                If xContact IsNot Nothing Then sCustName = xContact.Value("DisplayName", sCustName)
                xConn.SubPacket("Data", True) = xContact

                iRow = m_Grid.Rows.Add(GetPicture("Direction" & sAction), IIf(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), Tel, sCustName, gTranslate.TranslateDuration(Val(xConn.Value("DurationTotal", Nothing))), CommandDisplay)

                ' DialTel and DialName are what the Dial command and the New contact action read
                ' from the row packet.
                xConn.Value("DialTel") = xConn.Value("CallHistory\" & sDescription & "Tel", Nothing)
                xConn.Value("DialName") = xConn.Value(sDescription & "Contact\Name", Nothing)
                ' The two contact subpackets get id attributes: "Contact" for the remote side and
                ' "Local" for the own side.
                xConn.SubPacket(sDescription & "Contact", True).Attribute("id") = "Contact"
                xConn.SubPacket(sLocal & "Contact", True).Attribute("id") = "Local"

            Else

                xConn.Value("DialTel") = xConn.Value("CallHistory\" & sDescription & "Tel", Nothing)
                xConn.Value("DialName") = xConn.Value(sDescription & "Contact\Name", Nothing)

                ' The duration prefers CallHistory\DurationTotal and falls back to the entry's own
                ' DurationTotal.
                iRow = m_Grid.Rows.Add(GetPicture("Direction" & sAction), IIf(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), xConn.Value("CallHistory\CallerTel", Nothing) & "  " & xConn.Value("CallerContact\Name", Nothing), xConn.Value("CallHistory\CalledTel", Nothing) & "  " & xConn.Value("CalledContact\Name", Nothing), CommandDisplay, gTranslate.TranslateDuration(Val(xConn.Value("CallHistory\DurationTotal", xConn.Value("DurationTotal", Nothing)))))

            End If

            ' CallId and ContactId are written only on tagged rows, giving each entry row the same
            ' id pair whatever its type.
            If iRow <> 0 Then
                xConn.Value("CallId") = xConn.Value("CallHistoryId", Nothing)
                xConn.Value("ContactId") = xConn.Value(sDescription & "Contact\Id", Nothing)
                m_Grid.Rows(iRow).Height = RowHeightLine
                m_Grid.Rows(iRow).Tag = xConn
            End If

        Next

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Redraw")
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds one new entry at the top of the grid when a monitor or the device reports it. It acts
    ''' only on page 1, since older pages would shift, and only on ADD events; other events are
    ''' dropped. The layout mirrors Redraw, but the row is inserted at index 1, just below the top
    ''' header.
    ''' </summary>
    Private Sub Connections_Update(ByVal sCategory As String, ByVal sEvent As String, ByVal xPacket As dbPacket)
        On Error GoTo DoError

        Dim Values As dbPacket
        Dim sTel As String = ""
        Dim sName As String = ""
        Dim bMissed As Boolean
        Dim bRecorded As Boolean

        If Val(NavPage.Text) <> 1 Then Exit Sub
        If sEvent <> "ADD" Then Exit Sub

        ' Monitor callbacks may come from another thread. The call is re-posted to the UI thread
        ' with the same arguments and handled there.
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New Delegate_Event(AddressOf Connections_Update), New Object() {sCategory, sEvent, xPacket})
            Exit Sub
        End If

        Values = xPacket.SubPacket("Values")
        If Not Values.Valid Then Exit Sub

        Dim Style As New DataGridViewCellStyle(m_Grid.DefaultCellStyle)
        Style.ForeColor = Color.White

        Dim D As Date = CDate(Values.Value("Start", "00:00:00"))
        ' A new date needs its own header at index 0. If m_TopDate still holds its start value, no
        ' Redraw has run, so the grid is cleared first. Example: the top date is yesterday and a
        ' call comes in today. A header goes in at 0, the old header moves to 1, and the entry is
        ' then inserted at 1, between them.
        If m_TopDate <> D.Date Then
            If m_TopDate = #1/1/1999# Then m_Grid.Rows.Clear()
            m_Grid.Rows.Insert(0, My.Resources.TreeOpen, My.Resources.Blank1, Common.NiceDateTime(D, True))
            m_Grid.Rows(0).Height = RowHeightGroup
            m_Grid.Rows(0).DefaultCellStyle = StyleGroup
            m_Grid.Rows(0).Tag = New dbValues("Open=Y")
            m_TopDate = D.Date
        End If

        bMissed = IsTrue(Values.Value("CallHistory\Missed", Nothing))
        bRecorded = IsTrue(Values.Value("CallHistory\Recorded", Nothing))
        If bRecorded And (m_Grid.Columns(1).Visible = False) Then m_Grid.Columns(1).Visible = True

        Dim sDescription As String = ""
        Dim Action As String
        ' Same direction rules as Redraw. For the "CALL" type, an internal call leaves
        ' sDescription empty.
        Select Case UCase(Mid(Values.Value("Direction", Nothing), 1, 1))
            Case "I" ' Direction in of connection (customer -> local)
                Action = IIf(bMissed, "Missed", "In")
                sDescription = "Caller"

            Case "O" ' Direction out of connection (customer <- local)
                Action = IIf(bMissed, "No ans", "Out")
                sDescription = "Called"

            Case Else ' Direction internal of connection (local -> local)
                Action = IIf(bMissed, "No ans", "Int")
                If m_Type = "CONNECTION" Then
                    If Values.Value("CallerContact\Tel", Nothing) = Values.Value("ContactTel", Nothing) Then
                        sDescription = "Called"
                    Else
                        sDescription = "Caller"
                    End If

                ElseIf m_Type = "DEVICE" Then
                    If Values.Value("CallerContact\Tel", Nothing) = m_LocalTel Then
                        sDescription = "Called"
                    Else
                        sDescription = "Caller"
                    End If
                End If

        End Select

        Dim CommandDisplay As String = QT(Action)

        If m_Type = "CONNECTION" Then
            m_Grid.Rows.Insert(1, GetPicture("Direction" & Action), If(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), Values.Value("ContactTel", Nothing), Values.Value("CallHistory\" & sDescription & "Tel", Nothing) & "  " & Values.Value(sDescription & "Contact\Name", Nothing), CommandDisplay, gTranslate.TranslateDuration(Val(Values.Value("DurationTotal", Nothing))))

        ElseIf m_Type = "DEVICE" Then
            sTel = Values.Value("CallHistory\" & sDescription & "Tel", Nothing)
            sName = Values.Value(sDescription & "Contact\Name", Nothing)
            ' Attempt to get a new tel's name from cache
            Dim xContact As dbPacket = ContactCacheGet(sTel)
            If xContact IsNot Nothing Then sName = xContact.Value("DisplayName", sName)
            ' Stores the cached contact under Data as Redraw does, so clicks and menus on live
            ' rows behave the same.
            Values.SubPacket("Data", True) = xContact
            m_Grid.Rows.Insert(1, GetPicture("Direction" & Action), If(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), sTel, sName, gTranslate.TranslateDuration(Val(Values.Value("DurationTotal", Nothing))), CommandDisplay)
            ' Unlike Redraw, DialName here takes the cached display name when one is found.
            Values.Value("DialTel") = sTel
            Values.Value("DialName") = sName
        Else
            sTel = Values.Value("CallHistory\" & sDescription & "Tel", Nothing)
            sName = Values.Value(sDescription & "Contact\Name", Nothing)
            Values.Value("DialTel") = sTel
            Values.Value("DialName") = sName
            m_Grid.Rows.Insert(1, GetPicture("Direction" & Action), If(bRecorded, My.Resources.Recording, My.Resources.Blank1), Common.NiceDateTime(D.TimeOfDay), Values.Value("CallHistory\CallerTel", Nothing) & "  " & Values.Value("CallerContact\Name", Nothing), Values.Value("CallHistory\CalledTel", Nothing) & "  " & Values.Value("CalledContact\Name", Nothing), CommandDisplay, gTranslate.TranslateDuration(Val(Values.Value("CallHistory\DurationTotal", Values.Value("DurationTotal", Nothing)))))
        End If

        Values.Value("CallId") = Values.Value("CallHistoryId", Nothing)
        Values.Value("ContactId") = Values.Value(sDescription & "Contact\Id", Nothing)
        ' Index 1 is the row just inserted, since the header sits at 0.
        m_Grid.Rows(1).Height = RowHeightLine
        m_Grid.Rows(1).Tag = Values

        ' The fade-in runs on a pool thread that posts each step back to the UI thread. The row
        ' itself is passed as state, so later inserts do not change which row fades.
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf RowFadeIn), m_Grid.Rows(1))

        ' A new entry may bring a name for a number that older rows already show, so each row with
        ' that number is renamed.
        If m_Type = "DEVICE" Then UpdateNames(sTel, sName)

        ' With a specific filter on the call list, reload the page so that the page contents stay correct
        If m_Type = "CALL" AndAlso m_Filter.Count > 0 AndAlso Not m_Filter.HasSubPacket("All") Then
            NavPage_TextChanged(Nothing, Nothing)
        Else
            RaiseEvent PageChanged()
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.ConnectionsUpdate")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets the name cell (column 4) on each row whose number cell (column 3) equals sTel, which
    ''' matches the DEVICE layout. An empty sTel is refused because header rows have an empty column
    ''' 3 and would all be renamed.
    ''' </summary>
    Private Sub UpdateNames(ByVal sTel As String, ByVal sName As String)
        On Error GoTo DoError

        If Len(sTel) = 0 Then Exit Sub

        For Each R As DataGridViewRow In m_Grid.Rows
            If (R.Cells(3).Value & "") = sTel Then R.Cells(4).Value = sName   ' change 'Cust name' field
        Next

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.UpdateNames")
        Resume Next
    End Sub


    ''' <summary>
    ''' Runs on a pool thread in 11 steps, iFade 0 to 100 by 10, one every 100 ms, about 1.1 seconds
    ''' in all. Each step is posted to the UI thread, and the disposed check stops posting once the
    ''' control is gone.
    ''' </summary>
    Private Sub RowFadeIn(ByVal state As Object)
        On Error GoTo DoError

        For iFade As Integer = 0 To 100 Step 10
            If Me.IsDisposed Then Exit Sub
            Me.BeginInvoke(New Delegate_RowFadeIn2(AddressOf RowFadeIn2), New Object() {iFade, CType(state, DataGridViewRow)})
            Threading.Thread.Sleep(100)
        Next

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.RowFadeIn")
        Resume Next
    End Sub

    Private Sub RowFadeIn2(ByVal iFade As Integer, ByVal Row As DataGridViewRow)
        ' Gradually darkens the row's text from white to black.
        On Error GoTo DoError

        ' Turns the percent into a grey level: 0 gives 255 (white) and 100 gives 0 (black). For 50
        ' the result is 127.5, stored as 128 because the Integer assignment rounds half to even.
        iFade = 255 - (iFade * 2.55)
        Row.DefaultCellStyle.ForeColor = Color.FromArgb(iFade, iFade, iFade)
        ' Mono does not repaint a row when its style changes, so each step asks for it.
        If Row.DataGridView IsNot Nothing Then Row.DataGridView.InvalidateRow(Row.Index)
DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.RowFadeIn2")
        Resume Next
    End Sub

    ''' <summary>
    ''' Acts only in device mode. A completed connection is wrapped as a "Values" subpacket and
    ''' passed as an ADD event, so it takes the same path as monitor events; Connections_Update does
    ''' its own thread switch.
    ''' </summary>
    Private Sub Device_DeviceEvent(ByVal xValues As UCClient.dbPacket)
        On Error GoTo DoError

        If m_Type <> "DEVICE" Then Exit Sub

        Select Case UCase(xValues.Value("Event", Nothing))
            Case "CONNECTIONCOMPLETE"
                Dim xEvent As New dbPacket
                xEvent.SubPacket("Values") = xValues
                Connections_Update("Custom", "ADD", xEvent)


            Case "CONTACTUPDATE", "CONTACTREMOVE"
                ' Contact changes rename rows directly, so they are moved to the UI thread here.
                If Me.InvokeRequired Then
                    Me.BeginInvoke(New Delegate_DeviceEvent(AddressOf Device_DeviceEvent), New Object() {xValues})
                    Exit Sub
                End If
                For Each xTel As dbPacket In xValues.SubPacket("Telephone").SubPackets
                    ' Numbers are reduced to digits before matching, so a row matches only when
                    ' its shown number equals that digits-only form.
                    UpdateNames(DigitsOnly(xTel.InnerText), FenviLor.GetDisplayName(xValues))
                Next

        End Select

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.Device_DeviceEvent")
        Resume Next
    End Sub


    ''' <summary>
    ''' Changes the page text only. The TextChanged handler does the load and turns a page below 1
    ''' back into 1.
    ''' </summary>
    Private Sub Nav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NavLeft.Click, NavRight.Click
        On Error GoTo DoError

        If sender.name = "NavLeft" Then
            NavPage.Text = Val(NavPage.Text) - 1
        Else
            NavPage.Text = Val(NavPage.Text) + 1
        End If


DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.Nav_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Central load entry. It is called with sender Nothing from Initialize, Redraw,
    ''' ConfigureFilter and Connections_Update, and as an event when the text changes. A value below
    ''' 1 is set to 1 and the method returns; that assignment raises TextChanged again, and that
    ''' second call does the load.
    ''' </summary>
    Private Sub NavPage_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles NavPage.TextChanged
        On Error GoTo DoError

        If m_Grid Is Nothing Then Exit Sub
        If Val(NavPage.Text) < 1 Then
            NavPage.Text = 1
            Exit Sub
        End If
        ' Mono raises TextChanged twice when the text is set in code, first with the old text:
        ' that page is the one already asked for.
        If sender IsNot Nothing AndAlso Val(NavPage.Text) = m_Page Then Exit Sub
        m_Page = Val(NavPage.Text)

        m_Busy = True

        ' Shows the loading message through the message path of GetCalls_Result. nLoad is left at
        ' 0, so the message is never treated as stale.
        GetCalls_Result(New UCClient.dbResult("FAILURE", "", QT("Loading") & "..."))

        ' The page number is read here on the UI thread and handed over as state, with the load's
        ' number: a result that a later load has overtaken is not shown.
        m_Loads += 1
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf GetCalls_Async), New Object() {Val(NavPage.Text), m_Loads})

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.NavPage_TextChanged")
        Resume Next
    End Sub

    Private Sub GetCalls_Async(ByVal state As Object)
        On Error GoTo DoError

        ' state holds the page number and load number packed by NavPage_TextChanged.
        Dim Page As Integer = CInt(state(0))
        Dim res As New dbResult

        Select Case m_Mode

            ' A packet-only view has nothing to fetch, so no result is posted.
            Case ModePacket
                Exit Sub

            Case ModeDevice
                ' Both sources ask for 50 entries per page; the device is given a filter of "All".
                res = m_Device.GetCalls(New dbFilter("All"), 50, Page)

            Case ModeFilter
                res = gSession.dbGet("CONNECTIONHISTORY", m_Filter, m_Fields, New dbSorts("Start", True), New dbOptions("MaxRows=50,PageNo=" & Page))

        End Select
        ' The result goes to the UI thread with its load number; nothing is posted once the
        ' control is disposed.
        If Me.IsDisposed = False Then Me.BeginInvoke(New Delegate_GetCalls_Result(AddressOf GetCalls_Result), New Object() {res, state(1)})
        m_Busy = False

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.GetCalls_Async")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows a fetched page or a one-row message. A result from an older load is dropped when nLoad
    ''' is set and differs from m_Loads. A success with entities goes to Redraw and returns without
    ''' raising PageChanged. A success with none sets a description, and every other case shows
    ''' res.ErrorText.
    ''' </summary>
    Private Sub GetCalls_Result(ByVal res As UCClient.dbResult, Optional ByVal nLoad As Integer = 0)
        On Error GoTo DoError

        If nLoad > 0 AndAlso nLoad <> m_Loads Then Exit Sub
        If res.Success Then
            If res.Packet.SubPacket("Entities").Count > 0 Then
                Redraw(res.Packet.SubPacket("Entities"))
                Exit Sub
            End If
            res.Packet.Value("Description") = QT("No records to display")
        End If

        m_Grid.Rows.Clear()
        ' The message row's Tag is Nothing, so the click, menu and hover handlers leave it alone.
        Dim iRow As Integer = m_Grid.Rows.Add(My.Resources.Blank1, My.Resources.Blank1, "", "", res.ErrorText, "", "")
        m_Grid.Rows(iRow).Height = 40
        m_Grid.Rows(iRow).DefaultCellStyle.SelectionBackColor = Color.White
        m_Grid.Rows(iRow).Tag = Nothing

        RaiseEvent PageChanged()

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.GetCalls_Async")
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs on disposal and also as the reset at the start of each Initialize.
    ''' </summary>
    Private Sub CallHistory_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        On Error GoTo DoError

        ' And does not short-circuit, so both conditions are evaluated.
        If Len(m_MonitorId) > 0 And gSession IsNot Nothing Then
            gSession.dbMonitorEnd(m_MonitorId)
        End If

        m_MonitorId = ""

        If Not m_Device Is Nothing Then
            RemoveHandler m_Device.DeviceEvent, AddressOf Device_DeviceEvent
            m_Device = Nothing
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory_Disposed")
        Resume Next
    End Sub

    ''' <summary>
    ''' Keeps the pressed button for CellContentClick, whose own arguments carry no button.
    ''' </summary>
    Private Sub Grid_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles m_Grid.CellMouseDown
        m_Button = e.Button
    End Sub

    ''' <summary>
    ''' Acts only in device mode, where column 3 holds the number and column 4 the name. A name
    ''' click tries, in order: the first action of the first cached contact record; Show contact, if
    ''' the "!Contact" subpacket has a ForeignId; otherwise Create contact with the row's DialTel
    ''' and DialName.
    ''' </summary>
    Private Sub m_Grid_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles m_Grid.CellContentClick
        ' Sub handles when a link has been clicked in the list of calls.
        On Error GoTo DoError

        If e.RowIndex < 0 OrElse m_Button = MouseButtons.Right Then Exit Sub

        Dim Row As dbPacket = m_Grid.Rows(e.RowIndex).Tag

        ' Header and message rows are skipped here.
        If Row Is Nothing OrElse Not Row.Valid Then Exit Sub

        If e.ColumnIndex = 3 Then
            ' Dial column
            If m_Device IsNot Nothing Then
                m_Device.MakeCall(Row.Value("DialTel", Nothing))
            End If

        ElseIf e.ColumnIndex = 4 Then
            ' Name column 
            If m_Device IsNot Nothing Then
                Dim Contact As dbPacket = Row.SubPacket("Data", True)
                Dim action As dbPacket = Contact.SubPacket("\#1\Actions\#1", False)

                If (Not action Is Nothing) AndAlso action.Valid Then
                    DeviceAction(action.Value("Action", Nothing))
                Else
                    Contact = Row.SubPacket("!Contact", False)
                    If Not Contact Is Nothing AndAlso Len(Contact.Value("ForeignId", Nothing)) > 0 Then
                        DeviceAction("DeviceAction(Action=ShowContact,DeviceId=" & Row.Value("AccountId", Nothing) & ",ContactId=" & Contact.Value("ForeignId", Nothing) & ")")
                    Else
                        DeviceAction("DeviceAction(Action=CreateContact,Tel=" & Row.Value("DialTel", Nothing) & ",Name=" & Row.Value("DialName", Nothing) & ")")
                    End If
                End If
            End If
        End If
DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.m_Grid_CellContentClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' A left click on column 0 of a header row folds or unfolds that day. A right click selects
    ''' the row and opens the context menu near the pointer.
    ''' </summary>
    Private Sub Grid_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles m_Grid.CellMouseClick
        On Error GoTo DoError

        If e.RowIndex < 0 Then Exit Sub

        Dim Row As dbPacket = m_Grid.Rows(e.RowIndex).Tag
        If e.Button = Windows.Forms.MouseButtons.Left Then
            If e.ColumnIndex = 0 Then
                ' User clicked on the expand/contract group icon. 
                Dim bOpen As Boolean
                ' Entry rows have no "Open" value and fall through to Exit Sub, so only headers
                ' toggle.
                If Row.Value("Open", Nothing) = "Y" Then
                    m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosedHi
                    Row.Value("Open") = "N"
                    bOpen = False

                ElseIf Row.Value("Open", Nothing) = "N" Then
                    m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpenHi
                    Row.Value("Open") = "Y"
                    bOpen = True

                Else
                    Exit Sub
                End If

                ' Toggle the next group of records
                Dim iRow As Integer
                ' Rows after the header are hidden or shown up to the next row that has an "Open"
                ' value, which is the next header. Example: with a header at 0, entries at 1 and 2
                ' and a header at 3, clicking row 0 changes only rows 1 and 2.
                For iRow = e.RowIndex + 1 To m_Grid.RowCount - 1
                    Row = m_Grid.Rows(iRow).Tag
                    If Row.Value("Open", "@@@") <> "@@@" Then Exit Sub  ' Stop when another group line is found
                    m_Grid.Rows(iRow).Visible = bOpen
                Next
            End If

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            m_Grid.Rows(e.RowIndex).Selected = True
            ' e.X and e.Y are relative to the cell, so the cell's display rectangle turns them
            ' into grid coordinates. The menu is then raised by 14 pixels.
            Dim Cell As System.Drawing.Rectangle = m_Grid.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, True)
            ContactMenu(m_Grid.Rows(e.RowIndex).Tag, New Point(Cell.Left + e.X, Cell.Top + e.Y - 14))
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.Grid_CellMouseClick")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds a context menu for one entry row. Each item's Tag holds command text that ts_Click
    ''' parses: "Name(param" with no closing parenthesis for Dial, PlayRecording and ShowCall, and a
    ''' full DeviceAction(...) text for contact actions.
    ''' </summary>
    Private Sub ContactMenu(ByVal xConn As UCClient.dbPacket, ByVal mnuLocation As Point)
        Dim bOk As Boolean
        On Error GoTo DoError

        If xConn Is Nothing Then Exit Sub

        Dim xContact As UCClient.dbPacket = xConn.SubPacket("Data", True)
        Dim cm As New ContextMenuStrip
        ' The menu disposes itself after closing. BeginInvoke defers Dispose until the Closed
        ' event has finished.
        AddHandler cm.Closed, Sub(s, e) CType(s, Control).BeginInvoke(New MethodInvoker(AddressOf CType(s, Control).Dispose))
        Dim Item As ToolStripMenuItem

        ' See if we have a number to dial
        ' ===============================
        If Len(xConn.Value("DialTel", Nothing)) > 0 Then
            Item = New ToolStripMenuItem(QT("&Dial", True), My.Resources.Dial16, AddressOf ts_Click)
            Item.Tag = "Dial(" & xConn.Value("DialTel", Nothing)
            cm.Items.Add(Item)
        End If

        ' Recording (if entity is connectionhistory)
        ' =========
        If IsTrue(xConn.Value("CallHistory\Recorded", Nothing)) Then
            Item = New ToolStripMenuItem(QT("Play &recording", True), My.Resources.Recording, AddressOf ts_Click)
            Item.Tag = "PlayRecording(" & xConn.Value("CallHistoryId", Nothing)
            cm.Items.Add(Item)
        End If

        ' Show Call
        ' =========
        If IsFalse(xConn.Value("NoShow", "0")) Then
            ' Show call is offered when NoShow is false; a missing NoShow value is read as "0".
            Item = New ToolStripMenuItem(QT("Show &call", True), My.Resources.Call16, AddressOf ts_Click)
            Item.Tag = "ShowCall(" & xConn.Value("CallHistoryId", Nothing)
            cm.Items.Add(Item)
        End If

        ' Menu from the contact's actions
        ' ===============================
        Dim xRec As dbPacket
        Dim xAction As dbPacket
        ' Each action of each cached contact record becomes an item whose Tag is the action text.
        ' bOk records that at least one was added.
        For Each xRec In xContact.SubPackets
            For Each xAction In xRec.SubPacket("Actions", False).SubPackets

                Item = New ToolStripMenuItem("&" & QT(xAction.Value("Text", Nothing), True), GetPicture(xAction.Value("Picture", "ShowContact16")), AddressOf ts_Click)
                Item.Tag = xAction.Value("Action", Nothing)
                cm.Items.Add(Item)
                bOk = True

            Next
        Next

        ' If the above menu hasn't generated any commands, put up one to show it
        ' ======================================================================
        If Not bOk Then
            ' This fallback follows the same order as the name click in m_Grid_CellContentClick.
            Dim xParent As dbPacket = xConn.SubPacket("!Contact", False)
            If Not xParent Is Nothing AndAlso Len(xParent.Value("ForeignId", Nothing)) > 0 Then
                Item = New ToolStripMenuItem(QT("&Show contact", True), GetPicture("Contact16"), AddressOf ts_Click)
                Item.Tag = "DeviceAction(Action=ShowContact,DeviceId=" & xConn.Value("AccountId", Nothing) & ",ContactId=" & xParent.Value("ForeignId", Nothing) & ")"
            Else
                Item = New ToolStripMenuItem(QT("&New contact", True), GetPicture("ContactNew16"), AddressOf ts_Click)
                Item.Tag = "DeviceAction(Action=CreateContact,Tel=" & xConn.Value("DialTel", Nothing) & ",Name=" & xConn.Value("DialName", Nothing) & ")"
            End If
            cm.Items.Add(Item)
        End If

        ' Show the menu
        ' =============
        cm.Show(m_Grid, mnuLocation, ToolStripDropDownDirection.Right)


DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  ContactMenu")
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits the item's Tag at the first "(": the part before it is the command and the rest is
    ''' the parameter. For "ShowCall(42" the "(" is at position 9, so sParam is "42" and sCommand is
    ''' "ShowCall". A Tag with no "(" gets one appended for the search, which gives an empty
    ''' parameter and the whole text as the command.
    ''' </summary>
    Private Sub ts_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error GoTo DoError

        Dim sCommand As String = sender.tag & ""
        If Len(sCommand) = 0 Then Exit Sub

        Dim sParam As String = Mid(sCommand, InStr(sCommand & "(", "(") + 1)
        sCommand = Strings.Left(sCommand, InStr(sCommand & "(", "(") - 1)

        Select Case UCase(sCommand)
            Case "DIAL"
                ' Dial a telephone number using our device or the integrated UCClient device
                If m_Device Is Nothing Then
                    CType(gDevice, UCClient.Interfaces.IDeviceTelephony).MakeCall(sParam)
                Else
                    m_Device.MakeCall(sParam)
                End If

            Case "SHOWCALL"
                ' Show the details of the call
                ShowCall(sParam, Me.ParentForm)

            Case "PLAYRECORDING"
                ' Plays the soundfile for an item in the call history list
                PlayRecording(sParam)

            ' DeviceAction and MultiAction receive the whole Tag, not just the parameter.
            Case "DEVICEACTION"
                DeviceAction(sender.tag)

            Case "MULTIACTION"
                gTrayMenu.RaiseAction(sender.tag, New dbPacket)

        End Select

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  tsDial_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Hovering swaps a header icon for its highlighted version; CellMouseLeave swaps it back.
    ''' </summary>
    Private Sub Grid_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles m_Grid.CellMouseEnter
        On Error GoTo DoError

        If e.RowIndex < 0 Then Exit Sub

        Dim Row As dbPacket = m_Grid.Rows(e.RowIndex).Tag
        If e.ColumnIndex = 0 Then
            If Row Is Nothing Then Exit Sub
            If Row.Value("Open", Nothing) = "Y" Then
                m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpenHi
            ElseIf Row.Value("Open", Nothing) = "N" Then
                m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosedHi
            End If
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  Grid_CellMouseEnter")
        Resume Next
    End Sub

    Private Sub Grid_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles m_Grid.CellMouseLeave
        On Error GoTo DoError

        If e.RowIndex < 0 Then Exit Sub


        Dim Row As dbPacket = m_Grid.Rows(e.RowIndex).Tag
        If Row Is Nothing Then Exit Sub
        If e.ColumnIndex = 0 Then
            If Row.Value("Open", Nothing) = "Y" Then
                m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeOpen
            ElseIf Row.Value("Open", Nothing) = "N" Then
                m_Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = My.Resources.TreeClosed
            End If
        End If

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  Grid_CellMouseLeave")
        Resume Next
    End Sub

    Public Sub Translate()
        On Error GoTo DoError

        FenviLor.Translate(Me)
        FenviLor.Translate(Navigation)
        DataGridViewTextBoxColumn1.HeaderText = FenviLor.QT("Date") & "/" & FenviLor.QT("Time")

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & "  @  CallHistory.Translate")
        Resume Next
    End Sub


    ''' <summary>
    ''' Applies the Columns layout to the current grid, skipping unknown column names. Example:
    ''' "A,2,80;B,0,-1" moves A to display index 2 at width 80 and hides B. B's index 0 is left
    ''' alone, since only display indexes above 0 are applied.
    ''' </summary>
    Public Sub LoadCustom()
        On Error GoTo DoError

        Dim Cols() As String = Columns.Split(";")
        For Each s As String In Cols
            If Len(s) = 0 Then Continue For
            Dim a() As String = s.Split(",")
            Dim col As DataGridViewColumn = m_Grid.Columns.Item(a(0))
            If col Is Nothing Then Continue For
            If Val(a(2)) = -1 Then
                col.Visible = False
            ElseIf Val(a(2)) = -2 Then
                col.Visible = True
            Else
                ' Widths under 10 are raised to 10, so a width of 0 still leaves a narrow visible
                ' column.
                col.Width = Math.Max(Val(a(2)), 10)
            End If
            If Val(a(1)) > 0 Then col.DisplayIndex = Val(a(1))
        Next

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.LoadCustom")
        Resume Next
    End Sub

    ''' <summary>
    ''' Draws one-pixel lines at the left and right edges, sized by this control's width and height.
    ''' </summary>
    Private Sub Navigation_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Navigation.Paint
        On Error GoTo DoError

        Dim Pen As New Pen(Color.FromArgb(171, 173, 179))
        e.Graphics.DrawLine(Pen, Me.Width - 1, 0, Me.Width - 1, Me.Height - 1)
        e.Graphics.DrawLine(Pen, 0, 0, 0, Me.Height - 1)
        Pen.Dispose()

DoExit:

        Exit Sub

DoError:

        DealError(Err.Description & " @ CallHistory.CallHistory_Paint")
        Resume Next
    End Sub


    ''' <summary>
    ''' Opens the filter dialog on xFilter, or on the current filter when none is given. On success
    ''' the returned Filter XML replaces m_Filter's content in place and the current page reloads.
    ''' The dialog's result is returned either way.
    ''' </summary>
    Public Function ConfigureFilter(ByVal sCaption As String, ByVal xFilter As dbPacket) As UCClient.dbResult
        On Error GoTo DoError

        Dim frm As New frmCallFilter

        If xFilter Is Nothing Then xFilter = m_Filter

        Dim res As UCClient.dbResult = frm.ConfigureFilter(sCaption, xFilter)
        If res.Success Then
            m_Filter.XmlElement = res.Packet.SubPacket("Filter", True).XmlElement()
            NavPage_TextChanged(Nothing, Nothing)
        End If

        Return res

DoExit:

        Exit Function

DoError:

        DealError(Err.Description & " @ CallHistory.ConfigureFilter")
        Resume Next
    End Function


    Public ReadOnly Property Grid() As DataGridView
        Get
            Return m_Grid
        End Get
    End Property


    Public ReadOnly Property Filter() As UCClient.dbFilter
        Get
            Return m_Filter
        End Get
    End Property

End Class
