''' <summary>
''' Availability of a user (PresenceView's "Availability" action): the user state and the absence
''' text. AttemptConfigure returns them as SUCCESS with UserState and AbsenceText, or FAILURE/ABORTED.
''' </summary>
Friend Class frmProfile
    Inherits System.Windows.Forms.Form

    ' The user states the program sets elsewhere (SessionStatus, TrayMenu).
    Private Shared ReadOnly s_States() As String = {"AVAILABLE", "BUSY", "AWAY"}

    Friend WithEvents lblState As Label
    Friend WithEvents cmbState As ComboBox
    Friend WithEvents lblMessage As Label
    Friend WithEvents txtMessage As TextBox
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

    Public Sub New()
        Me.lblState = New Label With {.Name = "lblState", .Text = "Availability:", .Location = New Point(12, 15), .Size = New Size(95, 20)}
        Me.cmbState = New ComboBox With {.Name = "cmbState", .DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 12), .Size = New Size(200, 23)}
        Me.lblMessage = New Label With {.Name = "lblMessage", .Text = "Message:", .Location = New Point(12, 45), .Size = New Size(95, 20)}
        Me.txtMessage = New TextBox With {.Name = "txtMessage", .Location = New Point(110, 42), .Size = New Size(200, 23)}
        Me.btnOK = New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(140, 80), .Size = New Size(80, 26), .DialogResult = DialogResult.OK}
        Me.btnCancel = New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(230, 80), .Size = New Size(80, 26), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {lblState, cmbState, lblMessage, txtMessage, btnOK, btnCancel})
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
        Dim sState As String
        Dim xValues As UCClient.dbPacket

        FenviLor.Translate(Me)
        Me.Text = QT("Availability") & ": " & xUser.Value("Name", xUser.Value("ShortName"))
        For Each sState In s_States
            cmbState.Items.Add(QT(Proper(sState)))
            If UCase(xUser.Value("UserState")) = sState Then cmbState.SelectedIndex = cmbState.Items.Count - 1
        Next
        If cmbState.SelectedIndex < 0 Then cmbState.SelectedIndex = 0
        txtMessage.Text = xUser.Value("AbsenceText")

        If ShowDialog() <> DialogResult.OK Then Return New UCClient.dbResult("FAILURE", "ABORTED")

        xValues = New UCClient.dbPacket("Profile")
        xValues.Value("UserState") = s_States(cmbState.SelectedIndex)
        xValues.Value("AbsenceText") = Trim(txtMessage.Text)
        Return New UCClient.dbResult("SUCCESS", xValues)

eTrap:
        DealError(Err.Description & "  @  frmProfile.AttemptConfigure")
        Resume Next
    End Function

End Class
