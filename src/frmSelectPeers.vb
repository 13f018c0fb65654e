' Shows a modal dialog where the user searches peers by name and type, then returns the rows they
' picked. AttemptSelect stores the caller's filter and the multi-select flag, calls Init to fill
' the type combo, and may return a failure before the dialog is shown. Search_Click clones the
' stored filter, adds the name and type conditions, queries Device and refills the grid. After OK,
' AttemptSelect reads the selected rows back into a result packet. Every handler reports errors
' through Common.DealError and resumes at the next statement.
Imports UCClient
Imports UCClient.Interfaces

Friend Class frmSelectPeers
    ''' <summary>
    ''' Filter stored by AttemptSelect with PeerType already set; Search_Click clones it for each
    ''' search, so conditions from one search never carry into the next.
    ''' </summary>
    Private m_Filter As dbPacket = Nothing
    Private m_Multiple As Boolean = False

    ''' <summary>
    ''' Supplies both the peer query and the PeerTypes list; defaults to devCommon.
    ''' </summary>
    Public Device As IDevicePeers = devCommon

    Private Sub Search_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Search.Click
        On Error GoTo Error_Handler

        Dim Filter As dbPacket = m_Filter.Clone("Filter")
        Dim xPeer As dbPacket
        Dim result As dbPacket
        Dim r As DataGridViewRow

        Dim bDisplayState As Boolean = False    ' the 'state' column will only display
        '||  if any contact is found with a non-empty state

        '== determine information based upon the input form
        Filter("Condition.Or\ShortName", True) = txtName.Text
        ' The same txtName text goes under Condition.Or for both ShortName and Name, each with the
        ' Like operator, so one box searches both fields.
        Filter.SubPacket("Condition.Or\ShortName").Attribute("Operator") = "Like"
        Filter("Condition.Or\Name", True) = txtName.Text
        Filter.SubPacket("Condition.Or\Name").Attribute("Operator") = "Like"
        ' "All" keeps the caller's peer type; a chosen type replaces it.
        If cmbType.SelectedIndex > 0 Then Filter("PeerType") = cmbType.SelectedItem("ShortName")

        result = Device.GetPeers(Filter)

        ' Clearing first means the grid shows only the latest search's results.
        Grid.Rows.Clear()
        For Each xPeer In result.SubPackets
            r = New DataGridViewRow
            r.CreateCells(Grid)

            ' The peer Id is kept in the row Tag, not in a column; AttemptSelect reads it back
            ' from there.
            r.Tag = xPeer("Id")

            If Len(xPeer("State")) > 0 Then
                bDisplayState = True        ' since a contact was found with a non-empty state,
                '|| go ahead and display the state column
            End If

            r.Cells(colPicture.Index).Value = EntityPicture(xPeer("Type"), xPeer("State"), 0)
            r.Cells(colPhoto.Index).Value = My.Resources.Blank1
            r.Cells(colCurrentTel.Index).Value = xPeer("CurrentTel")
            r.Cells(colShortName.Index).Value = xPeer("ShortName")
            If Not colState Is Nothing Then r.Cells(colState.Index).Value = Translate(Proper(xPeer("State"), False), False, "", "")
            r.Cells(colName.Index).Value = xPeer("Name")
            r.Cells(colType.Index).Value = Translate(xPeer("Type"))
            ' The cell shows the translated type, but its Tag keeps the raw value, which is what
            ' AttemptSelect returns.
            r.Cells(colType.Index).Tag = xPeer("Type")
            Grid.Rows.Add(r)
        Next

        ' For example, if every peer found has an empty State, bDisplayState stays False and the
        ' column is hidden.
        colState.Visible = bDisplayState    ' do not display state column if no valid states found

        Grid.Sort(colName, System.ComponentModel.ListSortDirection.Ascending)

        ' Once results exist, Enter confirms the selection through OK.
        AcceptButton = OK
        Exit Sub

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.Search_Click")
        Resume Next
    End Sub

    Private Sub Init()
        On Error GoTo Error_Handler

        Dim xPeerType As dbPacket

        ' The "All" entry sits at index 0, which Search_Click treats as no type chosen, so it
        ' keeps the caller's PeerType.
        Dim xAll As New dbPacket("PeerType")
        Translate(Me)

        xAll("Name") = QT("All", False, "", "")

        cmbType.Items.Clear()

        Dim xPeerTypes As dbPacket = Device.GetProperty("PeerTypes")

        Me.Tag = Nothing

        cmbType.Items.Add(xAll)
        cmbType.SelectedIndex = 0

        ' If the device reports no peer types, the combo holds only "All".
        If xPeerTypes Is Nothing Then Exit Sub

        For Each xPeerType In xPeerTypes.SubPackets
            xPeerType("Name") = QT(xPeerType("Name"), False, "", "")
            ' Each type's name is translated in place, and ToStringName makes the combo display
            ' that Name.
            xPeerType.ToStringName = "Name"
            cmbType.Items.Add(xPeerType)
        Next
        Exit Sub

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.Init")
        Resume Next
    End Sub

    Public Function AttemptSelect(ByVal sPeerType As String, ByVal Filter As dbFilter, ByVal bAllowMultiple As Boolean) As dbResult
        On Error GoTo Error_Handler

        m_Filter = Filter
        m_Multiple = bAllowMultiple

        If m_Filter Is Nothing Then
            m_Filter = New dbFilter("Filter")
        End If
        ' sPeerType overwrites any PeerType already in the caller's filter.
        m_Filter("PeerType") = sPeerType

        Init()
        Grid.MultiSelect = m_Multiple

        ' Returns FAILURE/UNDERLYING without showing the dialog only when the Equipment branding
        ' text is empty and a session exists but is disconnected; with no session, the dialog
        ' opens.
        If Len(libBranding.GetBrandingText("Equipment", "")) = 0 Then
            If Not gSession Is Nothing Then
                If Not gSession.Connected Then
                    Return New dbResult("FAILURE", "UNDERLYING")
                End If
            End If
        End If

        Dim iResult As DialogResult = ShowDialog()

        If iResult = Windows.Forms.DialogResult.OK Then
            Dim xData As New dbPacket
            Dim xEntities As dbPacket = xData.SubPacket("Entities", True)
            Dim xPeer As dbPacket
            Dim dgr As DataGridViewRow

            ' Only selected rows are copied, in grid order, which is sorted by name; Entities
            ' stays empty if nothing is selected.
            For Each dgr In Grid.Rows
                If dgr.Selected Then
                    xPeer = New dbPacket("Peer")
                    xPeer("Id") = dgr.Tag
                    xPeer("CurrentTel") = dgr.Cells(colCurrentTel.Index).Value
                    xPeer("ShortName") = dgr.Cells(colShortName.Index).Value
                    xPeer("Name") = dgr.Cells(colName.Index).Value
                    xPeer("Type") = dgr.Cells(colType.Index).Tag

                    xEntities.Append(xPeer)
                End If
            Next

            AttemptSelect = New dbResult("SUCCESS", xData)
            Exit Function
        End If

        ' Reached when the dialog ends with any result other than OK, such as Cancel or closing
        ' the window.
        AttemptSelect = New dbResult("FAILURE", "ABORTED")
        Exit Function

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.AttemptSelect")
        Resume Next
    End Function

    Private Sub OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK.Click
        On Error GoTo Error_Handler

        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
        Exit Sub

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.OK_Click")
        Resume Next
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel.Click
        On Error GoTo Error_Handler

        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
        Exit Sub

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.Cancel_Click")
        Resume Next
    End Sub

    Private Sub Grid_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles Grid.CellDoubleClick
        On Error GoTo Error_Handler

        ' A row index of -1 is the column header, so double-clicking it does not confirm.
        If e.RowIndex < 0 Then Exit Sub

        OK_Click(Nothing, Nothing)
        Exit Sub

Error_Handler:
        Common.DealError(Err.Description & "  @  frmSelectPeers.Grid_CellDoubleClick")
        Resume Next
    End Sub
End Class
