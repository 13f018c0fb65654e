' Shows a modal dialog where the user builds a call-history filter from four choice lists and four
' text boxes. ConfigureFilter fills the lists through Init, preselects entries from an incoming
' filter packet, shows the form and returns m_Result after the dialog closes. OK_Click replaces
' m_Result with a success result that wraps a newly built filter packet, while Cancel leaves the
' initial failure result in place. Init must run before the SetComboId calls, because those select
' among the items it adds.
Imports UCClient

Friend Class frmCallFilter
    ''' <summary>
    ''' Starts as a failure so that closing by Cancel or the window box returns failure; only
    ''' OK_Click overwrites it.
    ''' </summary>
    Private m_Result As dbResult = New dbResult("FAILURE", "ABORTED")

    Public Function ConfigureFilter(ByVal sCaption As String, ByVal xFilter As dbPacket) As dbResult
        On Error GoTo errHandler
        Translate(Me)

        'Set the filter packet
        If xFilter Is Nothing Then xFilter = New dbPacket("Filter")
        'populate combos
        Init()

        If Len(sCaption) = 0 Then sCaption = "Filter"
        Me.Text = sCaption

        ' These keys match the ones OK_Click writes for the lists, so the filter from an earlier
        ' result can be passed back in to restore those selections.
        SetComboId(Me.cmbDay, xFilter("Day"))
        SetComboId(Me.cmbDirection, xFilter("CallHistory.Direction"))
        SetComboId(Me.cmbAnswered, xFilter("CallHistory.Missed"))
        SetComboId(Me.cmbExternal, xFilter("CallHistory.External"))

        txtDur1.Text = xFilter("Duration1")
        txtDur2.Text = xFilter("Duration2")
        txtTime1.Text = xFilter("Time1")
        txtTime2.Text = xFilter("Time2")

        'Default
        If Me.cmbDay.SelectedIndex = -1 Then Me.cmbDay.SelectedIndex = 0
        ' A list whose stored id matched no item falls back to its first entry, the "No filter"
        ' one.
        If Me.cmbDirection.SelectedIndex = -1 Then Me.cmbDirection.SelectedIndex = 0
        If Me.cmbAnswered.SelectedIndex = -1 Then Me.cmbAnswered.SelectedIndex = 0
        If Me.cmbExternal.SelectedIndex = -1 Then Me.cmbExternal.SelectedIndex = 0

        ' ShowDialog blocks until the form closes, so m_Result read afterwards reflects the button
        ' used.
        Me.ShowDialog()
        Return m_Result
errHandler:
        DealError(Err.Description & "  @  frmCallFilter.ConfigureFilter")
        ' Resume Next continues after the failing statement, so an error in one step is reported
        ' and the remaining steps still run.
        Resume Next
    End Function

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        On Error GoTo errHandler
        Dim oResp As New dbPacket("Result")
        Dim oFilter As New dbPacket("Filter")
        Dim oTemp As dbPacket

        ' Keeps SelectedItem from being Nothing when the id is read below.
        If Me.cmbDirection.SelectedIndex = -1 Then Me.cmbDirection.SelectedIndex = 0

        ' Each list item is a dbPacket built by Init; "No filter" items carry an empty id.
        oFilter("CallHistory.Direction") = Me.cmbDirection.SelectedItem.id
        oFilter("CallHistory.Missed") = Me.cmbAnswered.SelectedItem.id
        oFilter("CallHistory.External") = Me.cmbExternal.SelectedItem.id
        oFilter("Day") = Me.cmbDay.SelectedItem.id

        ' Each non-empty box becomes a child packet that names an expression and a comparison, so
        ' Duration1 "30" and Duration2 "120" keep calls whose total duration is at least 30 and at
        ' most 120.
        If Len(txtDur1.Text) > 0 Then
            oTemp = New dbPacket("Duration1")
            oTemp.Attribute("Expression") = "CallHistory.DurationTotal"
            oTemp.Attribute("Operator") = "GE"
            oTemp.InnerText = Trim(txtDur1.Text)
            oFilter.Append(oTemp)
        End If
        If Len(txtDur2.Text) > 0 Then
            oTemp = New dbPacket("Duration2")
            oTemp.Attribute("Expression") = "CallHistory.DurationTotal"
            oTemp.Attribute("Operator") = "LE"
            oTemp.InnerText = Trim(txtDur2.Text)
            oFilter.Append(oTemp)
        End If
        If Len(txtTime1.Text) > 0 Then
            oTemp = New dbPacket("Time1")
            ' Time boxes compare against the hour of the call start, so 9 and 17 keep calls that
            ' start from hour 9 through hour 17.
            oTemp.Attribute("Expression") = "DatePart(hh,CallHistory.Start)"
            oTemp.Attribute("Operator") = "GE"
            oTemp.InnerText = Trim(txtTime1.Text)
            oFilter.Append(oTemp)
        End If
        If Len(txtTime2.Text) > 0 Then
            oTemp = New dbPacket("Time2")
            oTemp.Attribute("Expression") = "DatePart(hh,CallHistory.Start)"
            oTemp.Attribute("Operator") = "LE"
            oTemp.InnerText = Trim(txtTime2.Text)
            oFilter.Append(oTemp)
        End If

        ' The caller receives the filter nested under a Result packet inside a SUCCESS dbResult.
        oResp.SubPacket("Filter", False) = oFilter
        m_Result = New dbResult("SUCCESS", oResp)

        Me.DialogResult = DialogResult.OK
        Me.Close()
        Exit Sub
errHandler:
        DealError(Err.Description & "  @  frmCallFilter.OK_Click")
        Resume Next
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        On Error GoTo errHandler
        ' m_Result is left untouched, so the caller gets the initial failure result.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
        Exit Sub
errHandler:
        DealError(Err.Description & "  @  frmCallFilter.Cancel_Click")
        Resume Next
    End Sub

    Private Sub Init()
        On Error GoTo errHandler

        Me.cmbDay.Items.Clear()
        Dim sParts() As String
        Dim oPacket As dbPacket
        ' Entries are "id,text" pairs separated by semicolons; "1,Monday" splits into id "1" and
        ' text "Monday". ToStringName makes the list display the Text value.
        For Each sPart As String In ",No filter;0,Sunday;1,Monday;2,Tuesday;3,Wednesday;4,Thursday;5,Friday;6,Saturday;7,Weekdays;8,Weekends".Split(New Char() {";"})
            sParts = sPart.Split(New Char() {","})
            oPacket = New dbPacket("Item")
            oPacket("Id") = sParts(0)
            oPacket("Text") = QT(sParts(1), False, "", "")
            oPacket.ToStringName = "Text"
            Me.cmbDay.Items.Add(oPacket)
        Next
        Me.cmbDirection.Items.Clear()
        For Each sPart As String In ",No filter;I,Inbound;O,Outbound".Split(New Char() {";"})
            sParts = sPart.Split(New Char() {","})
            oPacket = New dbPacket("Item")
            oPacket("Id") = sParts(0)
            oPacket("Text") = QT(sParts(1), False, "", "")
            oPacket.ToStringName = "Text"
            Me.cmbDirection.Items.Add(oPacket)
        Next

        Me.cmbAnswered.Items.Clear()
        For Each sPart As String In ",No filter;0,Answered;1,Not answered".Split(New Char() {";"})
            sParts = sPart.Split(New Char() {","})
            oPacket = New dbPacket("Item")
            oPacket("Id") = sParts(0)
            oPacket("Text") = QT(sParts(1), False, "", "")
            oPacket.ToStringName = "Text"
            Me.cmbAnswered.Items.Add(oPacket)
        Next

        Me.cmbExternal.Items.Clear()
        ' The entry order only sets display order; the stored ids put external as 1 and internal
        ' as 0.
        For Each sPart As String In ",No filter;1,External calls;0,Internal calls".Split(New Char() {";"})
            sParts = sPart.Split(New Char() {","})
            oPacket = New dbPacket("Item")
            oPacket("Id") = sParts(0)
            oPacket("Text") = QT(sParts(1), False, "", "")
            oPacket.ToStringName = "Text"
            Me.cmbExternal.Items.Add(oPacket)
        Next
        Exit Sub
errHandler:
        DealError(Err.Description & "  @  frmCallFilter.Init")
        Resume Next
    End Sub

End Class
