''' <summary>
''' Availability of a user (PresenceView's "Availability" action): the user state and the absence
''' text. AttemptConfigure returns them as SUCCESS with UserState and AbsenceText, or FAILURE/ABORTED.
''' </summary>
Friend Class frmProfile
    Inherits System.Windows.Forms.Form

    ' The user states the program sets elsewhere (SessionStatus, TrayMenu).
    Private Shared ReadOnly s_States() As String = {"AVAILABLE", "BUSY", "AWAY"}

    Friend WithEvents inpState As ctlInput
    Friend WithEvents inpMessage As ctlInput
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Sub New()
        Me.inpState = New ctlInput With {.Name = "inpState", .Location = New Point(12, 12), .Size = New Size(300, 24)}
        Me.inpMessage = New ctlInput With {.Name = "inpMessage", .Location = New Point(12, 42), .Size = New Size(300, 24)}
        Me.btnOK = New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(140, 80), .Size = New Size(80, 26), .DialogResult = DialogResult.OK}
        Me.btnCancel = New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(230, 80), .Size = New Size(80, 26), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {inpState, inpMessage, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.ClientSize = New Size(324, 118)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Name = "frmProfile"
        Me.Text = "Availability"
    End Sub

    Public Function AttemptConfigure(ByVal xUser As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo eTrap
        Dim xValues As UCClient.dbPacket

        FenviLor.Translate(Me)
        Me.Text = QT("Availability") & ": " & xUser.Value("Name", xUser.Value("ShortName"))
        ' The project's input control: a COMBO of the states (the item ids, shown by their translated
        ' names) and a TEXTBOX.
        inpState.Initialize("Availability", "COMBO:" & Join(s_States, ","), xUser.Value("UserState"))
        For i As Integer = 0 To inpState.cmbValue.Items.Count - 1
            inpState.cmbValue.Items(i).Value("Text") = QT(Proper(s_States(i)))
            inpState.cmbValue.Items(i) = inpState.cmbValue.Items(i)
        Next
        If inpState.cmbValue.SelectedIndex < 0 Then inpState.cmbValue.SelectedIndex = 0
        inpMessage.Initialize("Message", "TEXTBOX", xUser.Value("AbsenceText"))

        If ShowDialog() <> DialogResult.OK Then Return New UCClient.dbResult("FAILURE", "ABORTED")

        xValues = New UCClient.dbPacket("Profile")
        xValues.Value("UserState") = inpState.Value
        xValues.Value("AbsenceText") = Trim(inpMessage.Value)
        Return New UCClient.dbResult("SUCCESS", xValues)

eTrap:
        DealError(Err.Description & "  @  frmProfile.AttemptConfigure")
        Resume Next
    End Function

End Class
