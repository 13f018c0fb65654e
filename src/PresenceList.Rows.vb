' Keeps the presence grid's rows in step with peer and device packets: each row's Tag holds the
' packet it shows, RedrawRow turns that packet into cell values, and GroupAndSort runs after any
' change that moves a row between groups. Updates come from the device and peer lists and from
' each row's own peer, and are passed to the UI thread before the grid is touched. Peers are added
' by id and recorded in m_CustomIds so each id is added once, while m_NoRescan lets a batch of
' adds share one regroup at the end. A ring timer blinks the picture cell of ringing and held
' rows, and double-clicks and header clicks become call actions and sorts.
Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl


    ''' <summary>
    ''' Handles updates from both lists and, through Peer_Updated, from each row's own peer. The id
    ''' "*" matches every row, so one packet can redraw the whole grid.
    ''' </summary>
    Private Sub Devices_Updated(ByVal sEntityId As String, ByVal EntityOrPeer As UCClient.dbPacket, ByVal sChanges As String) Handles m_Devices.Updated, m_Peers.Updated
        On Error GoTo errHandler

        If InvokeRequired Then
            ' BeginInvoke queues the call and returns at once, so the raising thread never waits
            ' on the UI.
            BeginInvoke(New Delegate_ListUpdated(AddressOf Devices_Updated), sEntityId, EntityOrPeer, sChanges)
            Exit Sub
        End If

        Dim Row As DataGridViewRow
        Dim bRegroup As Boolean
        For Each Row In Grid.Rows
            If sEntityId = "*" OrElse Row.Tag.id = sEntityId Then
                If IsTrue(EntityOrPeer.Value("Hide")) Then
                    Grid.Rows.Remove(Row)
                    ' The walk stops right after a removal because the rows collection it
                    ' enumerates has changed.
                    Exit For
                Else
                    ' RedrawRow returns True when the row's value in the grouping column changed,
                    ' meaning the row now belongs in another group.
                    If RedrawRow(Row) Then
                        bRegroup = True
                    End If
                End If
            End If
        Next
        ' Regrouped once after the loop: regrouping moves the rows it walks.
        If bRegroup Then GroupAndSort("", "")

        Exit Sub

' Errors are logged with the method name, and Resume Next carries on at the statement after the
' failing one, which is the pattern in every handler here.
errHandler:
        DealError(Err.Description & "  @  PresenceList.Devices_Updated")
        Resume Next

    End Sub

    Private Sub Rescan()
        On Error GoTo errHandler

        Dim Row As DataGridViewRow
        For Each Row In Grid.Rows
        Next
        ' Rows are regrouped and re-sorted with the current grouping and sort.
        GroupAndSort("", "")

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  PresenceList.Rescan")
        Resume Next

    End Sub

    ''' <summary>
    ''' Takes a comma-separated id list. For "a,b", AddPeer runs for "a" and then "b" with its own
    ''' rescans held back, and Rescan runs once at the end.
    ''' </summary>
    Public Sub AddPeers(ByVal sPeerIds As String)
        On Error GoTo errHandler

        If InvokeRequired Then
            ' Invoke waits for the UI thread, so the caller returns only after the peers are in
            ' the grid.
            Me.Invoke(New Delegate_AddPeer(AddressOf AddPeers), sPeerIds)
            Exit Sub
        End If

        If Len(sPeerIds) = 0 Then Exit Sub

        Dim xPeers() = sPeerIds.Split(",")
        Dim sPeer As String
        m_NoRescan = True
        For Each sPeer In xPeers
            AddPeer(sPeer)
        Next
        m_NoRescan = False

        Rescan()

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  PresenceList.AddPeers")
        Resume Next

    End Sub

    Public Sub AddPeer(ByVal sId As String)
        On Error GoTo errHandler

        If InvokeRequired Then
            Me.Invoke(New Delegate_AddPeer(AddressOf AddPeer), sId)
            Exit Sub
        End If

        ' The commas on both sides in the check keep the match to whole entries. The id is recorded
        ' before the empty and hidden checks, so a hidden peer stays recorded and later adds of
        ' the same id are ignored.
        If InStr("," & m_CustomIds, "," & sId & ",") > 0 Then Exit Sub
        ' After adding "a" and then "b", m_CustomIds is "a,b,", so adding "b" again searches
        ' ",a,b," for ",b," and stops, while "ab" finds no match.
        m_CustomIds &= sId & ","

        Dim Row As New DataGridViewRow

        If Len(sId) = 0 Then Exit Sub

        Dim xPeer As New UCClient.Peer(m_Device, sId, True)
        If IsTrue(xPeer.Value("Hide")) Then
            Exit Sub
        End If

        Row.CreateCells(Grid)
        Row.Tag = xPeer

        ' The row's peer reports its own updates and removals, which are routed into the same
        ' paths as the list events.
        AddHandler xPeer.Updated, AddressOf Peer_Updated

        'New Peer - add Its bindevents (from the device) and initialize binds
        AddHandler xPeer.Removed, AddressOf Peer_Removed

        Dim idx As Integer = Grid.Rows.Add(Row)

        ' Rows.Add returns the index of the new row, which is the row that gets filled from the
        ' peer's values.
        RedrawRow(Grid.Rows(idx))

        ' Inside AddPeers this is skipped, and AddPeers rescans once after the batch.
        If Not m_NoRescan Then Rescan()

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  PresenceList.AddPeer")
        Resume Next

    End Sub

    ''' <summary>
    ''' Only valid peers are added, and they go through the id overload so the duplicate check still
    ''' applies.
    ''' </summary>
    Public Sub AddPeer(ByVal _Peer As UCClient.Peer)

        On Error GoTo errHandler

        If _Peer.Valid Then AddPeer(_Peer.Id)

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  PresenceList.AddPeer2")
        Resume Next

    End Sub

    Public ReadOnly Property View() As String
        Get

            ' The view name is always returned in upper case, whatever case m_View was set in.
            View = UCase(m_View)

        End Get
    End Property

    ''' <summary>
    ''' Quarter counts the four steps of a blink cycle. A ringing row shows its ringing picture at
    ''' quarter 0 and the neutral picture at quarter 2, keeping each for half a cycle, while a held
    ''' row changes picture every quarter and so blinks twice as fast.
    ''' </summary>
    Private Sub RingTimer_Tick(ByVal Quarter As Integer)

        On Error GoTo errHandler

        Dim sState As String
        Dim Row As DataGridViewRow
        Dim Peer As UCClient.dbPacket
        Dim nCol As Integer
        ' The timer ticks on a pool thread; the cells are changed on the UI thread.
        If InvokeRequired Then BeginInvoke(New RingTimerClass.TickEventHandler(AddressOf RingTimer_Tick), Quarter) : Exit Sub
        For Each Row In Grid.Rows
            If Not Row.Tag Is Nothing Then
                Peer = Nothing
                Peer = Row.Tag
                sState = ""
                sState = Row.Tag("State")
                If sState = "RINGING" Then
                    ' Only the first column bound to PICTURE is changed, and rows in any other
                    ' state are left to RedrawRow.
                    For nCol = 0 To Row.Cells.Count - 1
                        If UCase(Grid.Columns(nCol).DataPropertyName) = "PICTURE" Then
                            Select Case Quarter
                                Case 0
                                    Row.Cells(nCol).Value = PeerPicture(Row.Tag("Type"), "RINGING", Peer.Value("UserState"), Peer.Value("DirectionState"), Peer.Value("ForwardState"), Peer.Value("DndState"))
                                Case 2
                                    Row.Cells(nCol).Value = PeerPicture(Row.Tag("Type"), "UNKNOWN", Peer.Value("UserState"), Peer.Value("DirectionState"), Peer.Value("ForwardState"), Peer.Value("DndState"))
                            End Select
                            Exit For
                        End If
                    Next
                ElseIf sState = "HELD" Then
                    For nCol = 0 To Row.Cells.Count - 1
                        If UCase(Grid.Columns(nCol).DataPropertyName) = "PICTURE" Then
                            Select Case Quarter
                                Case 0, 2
                                    Row.Cells(nCol).Value = PeerPicture(Row.Tag("Type"), "HELD", Peer.Value("UserState"), Peer.Value("DirectionState"), Peer.Value("ForwardState"), Peer.Value("DndState"))
                                Case 1, 3
                                    Row.Cells(nCol).Value = PeerPicture(Row.Tag("Type"), "UNKNOWN", Peer.Value("UserState"), Peer.Value("DirectionState"), Peer.Value("ForwardState"), Peer.Value("DndState"))
                            End Select
                            Exit For
                        End If
                    Next
                End If

            End If
        Next

        Exit Sub

errHandler:
        DealError(Err.Description & "  @  PresenceList.RingTimer_Tick")
        Resume Next

    End Sub

    Friend Sub HandleAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)
        On Error GoTo errHandler

        ' The host asks for one of the list's own actions (the Tags that tsAction_Click takes, e.g.
        ' "MakeCall" or "History"), on xValues when given, otherwise on the selected peer.
        If Len(sAction) > 0 Then
            If xValues IsNot Nothing Then
                Toolbar.Tag = xValues
                ' The telephone number used by the action is CurrentTel, or ShortName when
                ' CurrentTel is not set.
                m_ActionTel = xValues.Value("CurrentTel", xValues.Value("ShortName"))
            End If
            ' A throwaway button carries the action name in its Tag, so tsAction_Click treats the
            ' request like a toolbar click.
            Dim oItem As New ToolStripButton
            oItem.Tag = sAction
            tsAction_Click(oItem, Nothing)
        End If

        Exit Sub

errHandler:
        DealError(Err.Description & " @ PresenceList.HandleAction")
        Resume Next

    End Sub

    ''' <summary>
    ''' Writes every bound cell from the row's packet. nCol advances with each column, so cell nCol
    ''' is assumed to belong to column nCol.
    ''' </summary>
    Private Function RedrawRow(ByVal Row As DataGridViewRow) As Boolean
        ' row must have tag assigned or will cause errors when trying to cast
        On Error GoTo errHandler

        Dim bChange As Boolean = False
        If Row Is Nothing Then Return bChange

        ' Peer may be removed from presence list, but not from presence monitor
        If Row.Tag Is Nothing Then Row.Tag = New UCClient.Peer("", False)

        Dim nCol As Integer = 0
        Dim sType As String
        Dim xPeer As UCClient.dbPacket = Row.Tag
        Dim Col As DataGridViewColumn
        For Each Col In Grid.Columns

            If UCase(Col.Name) = m_Group Then
                ' The old cell value is compared before the cell is overwritten below,
                ' case-insensitively, to detect a change of group.
                If UCase(Row.Cells(nCol).Value) <> UCase(xPeer.Value(Col.DataPropertyName)) Then
                    bChange = True
                End If
            End If

            Select Case UCase(Col.DataPropertyName)
                Case "PHOTO"
                    If UCase(xPeer.Value("Type")) = "PEER" Then
                        Row.Cells(nCol).Value = Row.Tag.Photo
                    Else
                        Row.Cells(nCol).Value = My.Resources.Blank1
                    End If
                Case "PICTURE"
                    sType = UCase(xPeer.Value("Type"))
                    ' A "DEVUC." prefix is stripped, so "DEVUC.DEVICE" becomes "DEVICE" before the
                    ' picture and number are chosen.
                    If Mid(sType, 1, 6) = "DEVUC." Then sType = Mid(sType, 7)
                    Row.Cells(nCol).Value = PeerPicture(sType, xPeer.Value("State"), xPeer.Value("UserState"), xPeer.Value("DirectionState"), xPeer.Value("ForwardState"), xPeer.Value("DndState"))
                Case "CURRENTTEL"
                    sType = UCase(xPeer.Value("Type"))
                    If Mid(sType, 1, 6) = "DEVUC." Then sType = Mid(sType, 7)
                    If sType = "DEVICE" Then
                        Row.Cells(nCol).Value = xPeer.Value("ShortName")
                        ' For a device the short name is its number, and it is stored back as
                        ' CurrentTel so calls and actions use it.
                        xPeer.Value("CurrentTel") = xPeer.Value("ShortName")
                    Else
                        ' Other peers keep a CurrentTel already set and otherwise fall back to
                        ' Tel.
                        xPeer.Value("CurrentTel") = xPeer.Value("CurrentTel", xPeer.Value("Tel"))
                        Row.Cells(nCol).Value = xPeer.Value("CurrentTel")
                    End If
                Case "DIRECTIONSTATE", "DIRECTION"
                    Select Case UCase(xPeer.Value("DirectionState"))
                        Case "O"
                            Row.Cells(nCol).Value = FenviLor.Translate("Out", False, "", "")
                        Case "I"
                            Row.Cells(nCol).Value = FenviLor.Translate("In", False, "", "")
                        Case "N"
                            Row.Cells(nCol).Value = FenviLor.Translate("Internal", False, "", "")
                        ' A direction code other than O, I, N or empty leaves the cell as it was.
                        Case ""
                            Row.Cells(nCol).Value = ""
                    End Select
                Case "STATE", "USERSTATE", "AGENTSTATE", "FORWARDSTATE", "DNDSTATE", "MESSAGESTATE"
                    ' State values are shown in proper case and translated, for example a raw
                    ' state becomes its translated display text.
                    Row.Cells(nCol).Value = FenviLor.Translate(Proper(xPeer.Value(Col.DataPropertyName), False), False, "", "")
                Case "MESSAGE"
                    Row.Cells(nCol).Value = xPeer.Value(Col.DataPropertyName, xPeer.Value("AbsenceText"))
                Case Else
                    If Len(Col.DataPropertyName) > 0 Then
                        Row.Cells(nCol).Value = xPeer.Value(Col.DataPropertyName)
                    End If
            End Select
            nCol += 1
        Next

        ' When this row's peer is the one the toolbar acts on, the selection handling is rerun so
        ' the toolbar shows its new state.
        If Toolbar.Tag Is Nothing Then
        ElseIf xPeer.Id = CType(Toolbar.Tag, UCClient.dbPacket).Id Then
            Grid_SelectionChanged(Nothing, Nothing)
        End If
        Return bChange

errHandler:
        DealError(Err.Description & " @ PresenceList.RedrawRow")
        Resume Next

    End Function

#Region "Conference / Add-Drop"

    Private Sub Peer_Removed(ByVal sEntityId As String)
        On Error GoTo errHandler

        'Called by child peer with lower case peer id of unwanted peer to remove
        Devices_Removed(sEntityId)

        Exit Sub

errHandler:
        DealError(Err.Description & " @ PresenceList.Peer_Removed")
        Resume Next

    End Sub

    Private Sub Peer_Updated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String)
        On Error GoTo errHandler

        'Called by child peer with lower case peer id of updated peer
        Devices_Updated(sEntityId, Packet, sChanges)

        Exit Sub

errHandler:
        DealError(Err.Description & " @ PresenceList.Peer_Updated")
        Resume Next

    End Sub

#End Region

    ''' <summary>
    ''' The call action depends on the device's calls: with a connected or conferenced call a
    ''' transfer to the peer is set up, with a ringing call the call is deflected to it, and
    ''' otherwise a new call is made to its CurrentTel.
    ''' </summary>
    Private Sub Grid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellDoubleClick
        On Error GoTo errHandler

        ' A row index below zero is the header row.
        If e.RowIndex < 0 Then Exit Sub
        If m_DeviceT Is Nothing Then Exit Sub

        Dim xPeer As UCClient.dbPacket = Grid.Rows(e.RowIndex).Tag
        Dim sConnID As String
        ' A group header row (it has an Open value) has no number to call.
        If xPeer.Value("Open", "@@@") <> "@@@" Then Exit Sub

        sConnID = m_DeviceT.GetConnectionId("Connected,Conferenced")
        If Len(sConnID) > 0 Then
            m_DeviceT.SetupTransfer(sConnID, xPeer.Value("CurrentTel"))
        Else
            sConnID = m_DeviceT.GetConnectionId("Ringing")
            If Len(sConnID) > 0 Then
                m_DeviceT.Deflect(sConnID, xPeer.Value("CurrentTel"))
            Else
                m_DeviceT.MakeCall(xPeer.Value("CurrentTel"))
            End If
        End If

        Exit Sub

errHandler:
        DealError(Err.Description & " @ PresenceList.Grid_CellDoubleClick")
        Resume Next

    End Sub

    Private Sub Grid_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Grid.ColumnHeaderMouseClick
        On Error GoTo errHandler

        ' A right-click opens the column menu at the pointer.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' e.Location is relative to the header cell, so the cell's place in the grid is added.
            mnuColumns.Show(Grid, New Point(Grid.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Left + e.X, Grid.GetCellDisplayRectangle(e.ColumnIndex, -1, True).Top + e.Y))
        Else
            ' A left click sorts by that column through the matching sort menu item, and columns
            ' without one are ignored.
            Select Case UCase(Grid.Columns(e.ColumnIndex).Name)
                Case "COLDEPARTMENT" : mnuSort_Click(mnuSortDept, Nothing)
                Case "COLDIRECTION" : mnuSort_Click(mnuSortDirection, Nothing)
                Case "COLNAME" : mnuSort_Click(mnuSortName, Nothing)
                Case "COLSTATE" : mnuSort_Click(mnuSortState, Nothing)
                Case "COLCURRENTTEL" : mnuSort_Click(mnuSortTel, Nothing)
                Case "COLUSERSTATE" : mnuSort_Click(mnuSortUserState, Nothing)
                Case "COLAGENTSTATE" : mnuSort_Click(mnuSortAgentState, Nothing)
                Case Else : Exit Sub
            End Select
        End If

        Exit Sub

errHandler:
        DealError(Err.Description & " @ PresenceList.Grid_ColumnHeaderMouseClick")
        Resume Next

    End Sub

End Class
