' Drives a presence grid where each row's Tag holds a dbPacket: group header rows carry an "Open"
' value of "Y" or "N" plus a "Group" name, and member rows have no "Open" value. GroupAndSort
' writes a sort key into column 0 of every row, adds a header for each group that lacks one, sorts
' with PresenceComparer, then drops headers left without members and hides members under closed
' headers. Mouse handlers expand or collapse the rows after a header, and the search box hides
' rows whose telephone and name do not contain the typed text. The sort and group menus set m_Sort
' or m_Group, call GroupAndSort with empty arguments so the stored values are used, then call
' SaveCustom.
Imports UCClient
Imports UCEncodeDecode
Imports UCClient.Interfaces
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Imports UCClientDB


Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub Grid_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles Grid.CellMouseClick
        On Error GoTo error_handler
        ' A negative row index is the column header strip, which has no dbPacket Tag.
        If e.RowIndex < 0 Then Exit Sub
        Dim dbP As dbPacket
        Dim state As Boolean
        Dim IBounds As Rectangle

        dbP = CType(Grid.Rows(e.RowIndex).Tag, dbPacket)

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            ' A left click only acts on header rows; on a member row "Open" is neither "Y" nor
            ' "N", so the handler exits. The icon is the highlighted one when the click landed on
            ' the picture column, because the pointer is still over it.
            If dbP.Value("Open") = "Y" Then
                'Close the rows below
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = IIf(e.ColumnIndex = Me.colPicture.Index, My.Resources.TreeClosedHi, My.Resources.TreeClosed)
                dbP.Value("Open") = "N"
                state = False
            ElseIf dbP.Value("Open") = "N" Then
                'Open the rows below
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = IIf(e.ColumnIndex = Me.colPicture.Index, My.Resources.TreeOpenHi, My.Resources.TreeOpen)
                dbP.Value("Open") = "Y"
                state = True
            ElseIf e.ColumnIndex = 2 Then 'Let the picture field
                Exit Sub
            Else
                'Do nothing (ensure we do not a the wrong cells
                Exit Sub
            End If

            Dim row As Integer
            ' Walks down from the clicked header until the next row that has an "Open" value,
            ' which is the next header. Example: header at row 3, members at 4 to 6, header at 7:
            ' collapsing hides rows 4, 5 and 6 and stops at 7.
            For row = e.RowIndex + 1 To Grid.RowCount - 1
                dbP = CType(Grid.Rows(row).Tag, dbPacket)
                ' "@@@" is the fallback returned when the key is absent, so any other result marks
                ' a header row.
                If dbP.Value("Open", "@@@") <> "@@@" Then
                    Exit Sub
                Else
                    Grid.Rows(row).Visible = state
                End If
            Next

        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then

            'Ensure we are dealing with a HOST CALL
            If m_DeviceT Is Nothing Then Exit Sub

            ' Header rows get no context menu; only member rows, which have no "Open" value, pass
            ' these two checks.
            If dbP.Value("Open") = "Y" Then Exit Sub
            If dbP.Value("Open") = "N" Then Exit Sub

            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                Grid.Rows(e.RowIndex).Selected = True
                ' The selection handler is run directly so the selection-dependent state matches
                ' the clicked row before the menu opens.
                Grid_SelectionChanged(Me, e)
                IBounds = Grid.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, True)  'Changed from false previously
                ' The menu's Tag carries the clicked row's dbPacket so the menu items can tell
                ' which row they act on.
                mnuContext.Tag = Grid.Rows(e.RowIndex).Tag
                ' The menu opens at the cell's display position plus the pointer offset inside the
                ' cell, raised by 14 pixels.
                mnuContext.Show(Grid, New Point(IBounds.Left + e.X, IBounds.Top + e.Y - 14), ToolStripDropDownDirection.Right)
            End If
        End If
        Exit Sub
' Any error is passed to DealError with the method name, then execution resumes at the statement
' after the failing one.
error_handler:
        Call DealError(Err.Description & " @ PresenceList.Grid_CellMouseClick")
        Resume Next
    End Sub


    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub Grid_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellMouseEnter
        On Error GoTo error_handler
        If e.RowIndex < 0 Then Exit Sub
        Dim dbP As dbPacket = CType(Grid.Rows(e.RowIndex).Tag, dbPacket)

        ' Only header rows on the picture column react, swapping in the highlighted icon that
        ' matches the open or closed state.
        If e.ColumnIndex = Me.colPicture.Index Then
            If dbP.Value("Open") = "Y" Then
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = My.Resources.TreeOpenHi
            ElseIf dbP.Value("Open") = "N" Then
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = My.Resources.TreeClosedHi
            End If
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  Grid_CellMouseEnter")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub Grid_CellMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellMouseLeave
        On Error GoTo error_handler
        If e.RowIndex < 0 Then Exit Sub
        Dim dbP As dbPacket = CType(Grid.Rows(e.RowIndex).Tag, dbPacket)

        ' Restores the plain icon when the pointer leaves the picture cell of a header row,
        ' undoing Grid_CellMouseEnter.
        If e.ColumnIndex = Me.colPicture.Index Then
            If dbP.Value("Open") = "Y" Then
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = My.Resources.TreeOpen
            ElseIf dbP.Value("Open") = "N" Then
                Grid.Rows(e.RowIndex).Cells(Me.colPicture.Index).Value = My.Resources.TreeClosed
            End If
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  Grid_CellMouseLeave")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Public Sub GroupAndSort(ByVal sGroupBy As String, ByVal sSortBy As String)
        On Error GoTo error_handler
        Dim iPos As Integer
        Dim sSubGroup As String
        Dim bOpen As Boolean
        Dim iRow As Integer
        ' Both lists are strings with ",,," as separator, starting with one so that any entry X
        ' can be found as ",,,X,,,".
        Dim sHeaderGroups As String = ",,,"
        Dim sGroups As String = ",,,"
        Dim sUsedGroups As String

        ' check that the presence list was not the default list for the view then show bottom othrq list only if anything has been previously set
        If Not gSession Is Nothing AndAlso (BottomToolStripMenuItem.CheckState = CheckState.Checked And gSession.HasPolicy("OtherHistory")) Then
            pnlPeer.Visible = True
            Grid.Height = pnlPeer.Top - Grid.Top
        Else
            Grid.Height = pnlPeer.Top - Grid.Top + 70
            pnlPeer.Visible = False
        End If

        ' Empty arguments keep the previous m_Group and m_Sort, which is how the menu handlers ask
        ' for a re-sort with values they have already stored.
        If Len(sGroupBy) > 0 Then m_Group = UCase(sGroupBy)
        If Len(sSortBy) > 0 Then m_Sort = UCase(sSortBy)


        'Set the default sort order when grouping by department
        If m_Group = m_Sort Then m_Sort = "COLNAME"

        'Check to see if grouping
        bOpen = Len(m_Group) > 0

        For iRow = 0 To Grid.RowCount - 1
            ' Header rows are the only ones with a "Group" value; their names are collected so
            ' existing headers are not added twice.
            sSubGroup = CType(CType(Grid.Rows(iRow).Tag, dbPacket).Value("Group", ""), String)
            If Len(sSubGroup) > 0 Then  'Rows with a 2nd level group have this value set
                sHeaderGroups = sHeaderGroups & sSubGroup & ",,,"
            Else
                If bOpen Then   'Set the 2 way group key
                    'Check to see if a new group (use the real value)
                    sSubGroup = CType(Grid.Rows(iRow).Cells(m_Group).Value, String)
                    ' An empty group value becomes "ZZZZZZ", so members with no value share one
                    ' group. Example: department "Sales" gives the key "SALES-A001" in column 0,
                    ' while its header later gets "SALES-A000".
                    If Len(sSubGroup) = 0 Then sSubGroup = "ZZZZZZ"
                    Grid.Rows(iRow).Cells(0).Value = UCase(sSubGroup) & "-A001"

                    ' The compare is case-insensitive, so "Sales" and "SALES" add a single entry.
                    If InStr(sGroups, ",,," & sSubGroup & ",,,", CompareMethod.Text) = 0 Then
                        sGroups = sGroups & sSubGroup & ",,,"
                    End If
                Else    'If not grouping then ensure the group column
                    'does not prevent sorting
                    Grid.Rows(iRow).Cells(0).Value = ""
                End If
            End If
        Next

        'Remember the full list of top end groups
        'before removing the 2nd levels from the list
        sUsedGroups = sGroups

        ' Mid from position 4 drops the leading separator; each pass then takes the text up to the
        ' next ",,," and moves past it. The extra ",,," appended keeps InStr from returning 0 on
        ' the last entry.
        sHeaderGroups = Mid(sHeaderGroups, 4)
        While Len(sHeaderGroups) > 0
            sSubGroup = Mid(sHeaderGroups, 1, InStr(sHeaderGroups & ",,,", ",,,") - 1)
            sHeaderGroups = Mid(sHeaderGroups, InStr(sHeaderGroups & ",,,", ",,,") + 3)

            iPos = InStr(sGroups, ",,," & sSubGroup & ",,,", CompareMethod.Text)
            If iPos > 0 Then
                ' The whole entry, found as above whatever its case, becomes one separator, so
                ' ",,,SALES,,,HR,,," becomes ",,,HR,,,". Only groups with no header yet are left to add.
                sGroups = Replace(sGroups, ",,," & sSubGroup & ",,,", ",,,", , , CompareMethod.Text)
            End If
        End While

        'Add the first level groups
        'Use the grouping field as the sort key
        sGroups = Mid(sGroups, 4)
        ' Each group still in sGroups has no header yet and gets a new row that starts open, with
        ' the open icon in cell 2 and the group style.
        While Len(sGroups) > 0
            sSubGroup = Mid(sGroups, 1, InStr(sGroups & ",,,", ",,,") - 1)
            sGroups = Mid(sGroups, InStr(sGroups & ",,,", ",,,") + 3)

            Dim row As New DataGridViewRow
            row.CreateCells(Grid)
            row.Cells(0).Value = UCase(sSubGroup) & "-A000"
            row.Cells(2).Value = My.Resources.TreeOpen
            Dim dbP As New dbPacket("Row", "Open=Y")
            dbP.Value("Group", True) = sSubGroup
            ' The header's displayed name for the "ZZZZZZ" group is a translated "(No department)"
            ' when grouping by department and blank otherwise, while its stored "Group" value
            ' stays "ZZZZZZ".
            If sSubGroup = "ZZZZZZ" Then sSubGroup = IIf(m_Group = "COLDEPARTMENT", gTranslate.Translate("(No department)"), "")
            row.Cells(Me.colName.Index).Value = sSubGroup
            row.Tag = dbP
            row.DefaultCellStyle = StyleGroup
            Grid.Rows.Add(row)
        End While

        Grid.Sort(New PresenceComparer(m_Group, m_Sort))

        ' This pass relies on each header sorting ahead of its members: bOpen holds the state of
        ' the most recent header and applies to the member rows that follow it.
        bOpen = True
        iRow = 0
        While iRow < Grid.RowCount
            sSubGroup = CType(CType(Grid.Rows(iRow).Tag, dbPacket).Value("Group", "@@@"), String)
            If sSubGroup <> "@@@" Then 'it is a 2nd level group
                ' A header whose group has no members left is removed; iRow is not advanced
                ' because the next row has moved into that index. Example: headers SALES and HR
                ' with members only in SALES leave sUsedGroups as ",,,SALES,,,", so the HR header
                ' goes.
                If InStr(sUsedGroups, ",,," & sSubGroup & ",,,", CompareMethod.Text) = 0 Then   'all deleted groups
                    Grid.Rows.RemoveAt(iRow)
                    Continue While
                Else
                    ' A header with no "Open" value is treated as open. When grouping is off,
                    ' sUsedGroups is just ",,," so every header is removed and bOpen stays True,
                    ' leaving all members visible.
                    bOpen = CType(Grid.Rows(iRow).Tag, dbPacket).Value("Open", "Y") = "Y"
                End If
            Else
                'Hide the records of any closed groups
                Grid.Rows(iRow).Visible = bOpen
            End If
            iRow += 1
        End While
        Exit Sub
error_handler:
        Call DealError(Err.Description & " @ PresenceList.Resort")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub PresenceList_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles Grid.DataError
        On Error GoTo error_handler
        ' The grid's data error is marked cancelled here and nothing is reported to DealError.
        e.Cancel = True
        Exit Sub
error_handler:
        Call DealError(Err.Description & " @ PresenceList.PresenceList_DataError")
        Resume Next
    End Sub

    ''' <summary>
    ''' Unhooks the ring timer and disposes the device and peer objects before clearing the grid and
    ''' dropping the references.
    ''' </summary>
    Private Sub PresenceList_Disposed() Handles Me.Disposed
        On Error GoTo error_handler
        RemoveHandler RingTimer.Tick, AddressOf RingTimer_Tick
        If Not m_Devices Is Nothing Then m_Devices.Dispose()
        If Not m_Peers Is Nothing Then m_Peers.Dispose()
        ClearGrid()
        m_Peers = Nothing
        m_Devices = Nothing
        m_Device = Nothing
        m_CustomIds = ""
        Exit Sub
error_handler:
        Call DealError(Err.Description & " @ PresenceList.PresenceList_Disposed")
        Resume Next
    End Sub

    '*******************************************************************************
    ' If the contorl is resized then resize and adjust the child controls
    '*******************************************************************************
    Private Sub PresenceList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo error_handler
        Dim i As Integer
        Dim j As Integer
        Dim iTotal As Integer

        ' Adjust the height or width of the list of presences on resize
        tsSearch.Width = IIf(mnuViewCustom.Checked, Me.Width - 80, Me.Width - 36)
        btnDial.Left = tsSearch.Width - btnDial.Width + 1
        ' The action toolbar is laid out only once a device is set.
        If m_Device Is Nothing Then Exit Sub

        ' Tries the largest count i first: items 1 to i keep full width with text, the rest shrink
        ' to 20-pixel icons; item 0 is never resized. Example: items 0 to 3, m_ActionWidth(1 to 3)
        ' = 60, 70, 80 and a 200-pixel bar (limit 190): i = 3 needs 210, i = 2 needs 20 + 130 =
        ' 150, so items 1 and 2 show text and item 3 an icon.
        For i = tsActions.Items.Count - 1 To 0 Step -1
            iTotal = (tsActions.Items.Count - i - 1) * 20
            For j = i To 1 Step -1
                iTotal = iTotal + m_ActionWidth(j)
            Next

            If iTotal <= tsActions.Width - 10 Then
                For j = 1 To i
                    tsActions.Items(j).Width = m_ActionWidth(j)
                    tsActions.Items(j).DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
                Next j
                For j = i + 1 To tsActions.Items.Count - 1
                    tsActions.Items(j).Width = 20
                    tsActions.Items(j).DisplayStyle = ToolStripItemDisplayStyle.Image
                Next j
                Exit For
            End If
        Next i

        ' When even i = 0 does not fit, iTotal is the all-icon width and every item from 1 up is
        ' set to a 20-pixel icon; with no items the loop never runs and iTotal stays 0.
        If iTotal > tsActions.Width - 10 Then
            For j = 1 To tsActions.Items.Count - 1
                tsActions.Items(j).Width = 20
                tsActions.Items(j).DisplayStyle = ToolStripItemDisplayStyle.Image
            Next j
        End If

        ' Anchoring peers window to bottom of PresenceList
        pnlPeer.Top = Me.Height - 70

        ' On Resize, check that the presence list was not the default list for the view then show bottom othrq list only if anything has been previously set
        If Not gSession Is Nothing AndAlso (BottomToolStripMenuItem.CheckState = CheckState.Checked And gSession.HasPolicy("OtherHistory")) Then
            pnlPeer.Visible = True
            Grid.Height = pnlPeer.Top - Grid.Top
        Else
            Grid.Height = pnlPeer.Top - Grid.Top + 70
            pnlPeer.Visible = False
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.Resize")
        Resume Next
    End Sub

    '*******************************************************************************
    ' Used to enable the dial button
    '*******************************************************************************
    Private Sub tsSearch_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSearch.Enter
        On Error GoTo error_handler
        ' An italic font marks the placeholder prompt; entering clears it and leaves Dial disabled
        ' until tsSearch_TextChanged sees text.
        If tsSearch.Font.Italic Then
            tsSearch.Font = New Font(tsSearch.Font, FontStyle.Regular)
            tsSearch.ForeColor = Color.Black
            tsSearch.Text = ""
            btnDial.Enabled = False
            btnDial.Visible = True
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsSearch_Enter")
        Resume Next
    End Sub

    '*******************************************************************************
    ' This is used to override default search box action and use it to change the
    '    presence list selection
    '   Cursor Up            - Move one peer up
    '   Cursor Down          - Move one peer down
    '   Cursor Right         - Preform default action, move cursor right in text box
    '   Delete,Backspace, etc- All other characters will be blocked and go back to
    '                             the text box to be handled by that control
    '*******************************************************************************
    Private Sub tsSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tsSearch.KeyDown
        On Error GoTo error_handler
        ' Arrow keys move the grid selection only when a row is already selected.
        If Grid.SelectedRows.Count = 0 Then Exit Sub
        Dim iRow As Integer
        Select Case e.KeyCode
            Case Keys.Up
                ' The target row is clamped to the grid's first and last rows.
                iRow = Math.Max(Grid.SelectedRows(0).Index - 1, 0)
            Case Keys.Down
                iRow = Math.Min(Grid.SelectedRows(0).Index + 1, Grid.RowCount - 1)
            Case Keys.Right
                Exit Sub
            Case Else  'Left, CLR,etc Ignore the next action and let search box handle it
                Exit Sub
        End Select

        ' A hidden row, collapsed or filtered out, stops the move instead of being skipped.
        If Not Grid.Rows(iRow).Visible Then Exit Sub

        Grid.Rows(iRow).Selected = True
        Dim iCol As Integer
        ' The current cell is set to the first visible column so the grid's current row follows
        ' the selection.
        For iCol = 0 To Grid.ColumnCount - 1
            If Grid.Columns(iCol).Visible Then
                Grid.CurrentCell = Grid.Rows(iRow).Cells(iCol)
                Exit For
            End If
        Next iCol
        ' Handling the key keeps Up and Down from also acting inside the search box.
        e.Handled = True
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsSearch_KeyDown")
        Resume Next
    End Sub

    '*******************************************************************************
    ' Allow return to dial the digits in teh search box
    '*******************************************************************************
    Private Sub tsSearchOrGrid_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tsSearch.KeyPress, Grid.KeyPress
        On Error GoTo error_handler
        ' If the returned key is the one to dial the text in the search box then inititate the call from it here
        If e.KeyChar = vbCr Then
            btnDial_Click(Nothing, Nothing)
            e.Handled = True
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsSearchOrGrid_KeyPress")
        Resume Next
    End Sub

    '*******************************************************************************
    ' Used to disable the dial buton
    '*******************************************************************************
    Private Sub tsSearch_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSearch.Leave
        On Error GoTo error_handler
        ' An empty box gets the italic, light gray prompt back; tsSearch_TextChanged reads that
        ' gray colour as "no filter".
        If Len(tsSearch.Text) = 0 Then
            tsSearch.Font = New Font(tsSearch.Font, FontStyle.Italic)
            tsSearch.ForeColor = Color.LightGray
            tsSearch.Text = FenviLor.Translate("(Enter search text or number to dial)", False, "", "")
            btnDial.Visible = False
        End If
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsSearch_Leave")
        Resume Next
    End Sub

    '*******************************************************************************
    ' Used to search the peers list aas teh user types into the text bos at the top
    ' of the control
    '*******************************************************************************
    Private Sub tsSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSearch.TextChanged
        On Error GoTo error_handler
        Dim Search As String = ""
        Dim bmatch As Boolean
        Dim bOpen As Boolean
        Dim bSearch As Boolean
        Dim searchString As String

        btnDial.Enabled = Len(tsSearch.Text) > 0    'Enables the Dial button if the search box is not blank

        ' No filter applies while the prompt is shown (gray text) or the box is empty.
        bmatch = tsSearch.ForeColor = Color.LightGray Or Len(tsSearch.Text) = 0
        bOpen = True
        bSearch = False

        For iRow As Integer = 0 To Grid.RowCount - 1
            Search = CType(CType(Grid.Rows(iRow).Tag, dbPacket).Value("Open"), String)

            ' Header rows show only when there is no filter, and each one sets bOpen for the
            ' members below it.
            If Search = "Y" Then
                bOpen = True
                Grid.Rows(iRow).Visible = bmatch
            ElseIf Search = "N" Then
                bOpen = False
                Grid.Rows(iRow).Visible = bmatch
            Else
                If bmatch Then
                    ' Without a filter a member's visibility follows its header's open state; with
                    ' a filter the collapsed state is not consulted.
                    Grid.Rows(iRow).Visible = bOpen
                Else
                    ' Telephone and name are joined with "##" so a match cannot span both; "Ann"
                    ' matches the name "Joanne" case-insensitively, but "123" does not match
                    ' telephone "5512" followed by the name "3rd desk".
                    searchString = CType(Grid.Rows(iRow).Cells("colCurrentTel").Value & "##" & Grid.Rows(iRow).Cells("colName").Value & "##", String)
                    Grid.Rows(iRow).Visible = InStr(searchString, tsSearch.Text, CompareMethod.Text) > 0
                End If
            End If
        Next
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsSearch_TextChanged")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub mnuSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSortAgentState.Click, mnuSortDept.Click, mnuSortDirection.Click, mnuSortName.Click, mnuSortState.Click, mnuSortTel.Click, mnuSortUserState.Click
        On Error GoTo error_handler
        ' Appending "" turns a Nothing Tag into an empty string; the Tag of the clicked item
        ' becomes the sort column name.
        m_Sort = UCase(sender.tag & "")
        mnuSortTel.Checked = False
        mnuSortDept.Checked = False
        mnuSortDirection.Checked = False
        mnuSortName.Checked = False
        mnuSortState.Checked = False
        mnuSortUserState.Checked = False
        mnuSortAgentState.Checked = False
        ' Every sort item is unchecked first so only the clicked one ends up checked.
        sender.Checked = True
        GroupAndSort("", "")
        SaveCustom()
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.mnuSort_Click")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Public Sub tsBottom_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BottomToolStripMenuItem.Click
        On Error GoTo error_handler
        ' Subtracting from 1 flips CheckState between Unchecked (0) and Checked (1); GroupAndSort
        ' then reapplies the peer panel layout.
        BottomToolStripMenuItem.CheckState = (1 - BottomToolStripMenuItem.CheckState)
        GroupAndSort("", "")
        SaveCustom()
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.tsBottom_Click")
        Resume Next
    End Sub

    '*******************************************************************************
    '*
    '*
    '*
    '*******************************************************************************
    Private Sub mnuGroup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuGroupAgentState.Click, mnuGroupNone.Click, mnuGroupDept.Click, mnuGroupDirection.Click, mnuGroupState.Click, mnuGroupUserState.Click
        On Error GoTo error_handler
        ' A Tag that is empty or Nothing sets m_Group to "", which GroupAndSort treats as no
        ' grouping.
        m_Group = UCase(sender.tag & "")
        mnuGroupDept.Checked = False
        mnuGroupState.Checked = False
        mnuGroupDirection.Checked = False
        mnuGroupUserState.Checked = False
        mnuGroupAgentState.Checked = False
        mnuGroupNone.Checked = False
        sender.Checked = True
        GroupAndSort("", "")
        SaveCustom()
        Exit Sub
error_handler:
        Call DealError(Err.Description & "  @  PresenceList.mnuGroup_Click")
        Resume Next
    End Sub

End Class
