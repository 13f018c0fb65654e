' Collects the agent id, ACD group and PIN needed to log an agent in or out of a telephony device.
' AttemptLoginOut reads the device's capabilities to choose which input panels to show, shows this
' form modally, and on OK passes the trimmed fields to the device's login or logout call. The OK
' and Cancel buttons only set the dialog result that AttemptLoginOut tests. Errors in each routine
' are reported through DealError, and execution resumes at the next statement.
Imports UCClient

Partial Friend Class frmAgent

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        On Error GoTo eTrap

ExitHere:
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
        Exit Sub

eTrap:
        'SHOULD BE NO ERRORS HERE
        DealError(Err.Description & "  @  frmAgent.OK_Click")
        Resume Next
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        On Error GoTo eTrap

ExitHere:
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
        Exit Sub

eTrap:
        'SHOULD BE NO ERRORS HERE
        DealError(Err.Description & "  @  frmAgent.Cancel_Click")
        Resume Next
    End Sub

    Public Function AttemptLoginOut(ByVal frmParent As System.Windows.Forms.Form, ByVal _Device As UCClient.Interfaces.IDeviceTelephony, ByVal sCommand As String) As UCClient.dbResult
        On Error GoTo eTrap

        Dim nResult As System.Windows.Forms.DialogResult
        ' A login or logout call that raises an error leaves this failure to be returned.
        Dim proResult As New UCClient.dbResult("FAILURE", "UNDERLYING")
        Dim sValue As String
        Dim dbPro As UCClient.dbPacket

        'check the device for logout properties
        dbPro = CType(_Device.GetProperty("Capabilities"), UCClient.dbPacket)
        ' The capability key is built before the command is uppercased, so a command of "Logout"
        ' looks up "AgentLogout".
        sValue = CStr(dbPro.Value("Agent" & sCommand, Nothing))
        sCommand = UCase(sCommand)

        ' Matching ignores case, so a value of "AgentId,AcdGroup" shows the agent and group panels
        ' and hides the PIN panel.
        pnlAgent.Visible = InStr(sValue, "AgentId", CompareMethod.Text) > 0
        pnlGroup.Visible = InStr(sValue, "AcdGroup", CompareMethod.Text) > 0
        pnlPassword.Visible = InStr(sValue, "Pin", CompareMethod.Text) > 0

        nResult = Me.ShowDialog(frmParent)
        txtUser.Text = Trim(txtUser.Text)
        txtGroup.Text = Trim(txtGroup.Text)
        txtPassword.Text = Trim(txtPassword.Text)

        ' Any result other than OK, including closing the window, returns ABORTED without calling
        ' the device.
        If nResult = System.Windows.Forms.DialogResult.OK Then
            ' Every command other than LOGOUT is treated as a login.
            If sCommand = "LOGOUT" Then
                proResult = _Device.AgentLogout(txtUser.Text, txtGroup.Text)
                Return proResult
            Else
                proResult = _Device.AgentLogin(txtUser.Text, txtGroup.Text, txtPassword.Text)
                Return proResult
            End If
        Else
            Return New UCClient.dbResult("FAILURE", "ABORTED")
        End If

        Exit Function

eTrap:
        'SHOULD BE NO ERRORS HERE
        DealError(Err.Description & "  @  frmAgent.AttemptLoginOut")
        Resume Next
    End Function

    Private Sub frmAgent_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo eTrap

        Translate(Me)

        ' Focus goes to the user field if it is visible, otherwise to the group field, otherwise
        ' it is left to the form.
        If txtUser.Visible Then
            Me.ActiveControl = txtUser
        ElseIf txtGroup.Visible Then
            Me.ActiveControl = txtGroup
        End If

        Exit Sub

eTrap:
        'SHOULD BE NO ERRORS HERE
        DealError(Err.Description & "  @  frmAgent.Load")
        Resume Next
    End Sub

End Class
