''' <summary>
''' Acts as a keypad that sends one DTMF tone per digit button through Device on ConnectionId, which
''' the caller must set first, and closes itself on the close button or once another window takes
''' the foreground.
''' </summary>
Friend Class frmDigits
    Public Device As UCClient.Interfaces.IDeviceTelephony = Nothing
    Public ConnectionId As String = ""
    Private Sub Timer250_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer250.Tick
        On Error GoTo errorHandler
        ' Checked on every tick, so the dialog closes soon after it loses focus.
        If GetForegroundWindow <> Handle Then Close()
        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  frmDigits.Timer250_Tick")
        Resume Next
    End Sub

    Private Sub Digit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Digit11.Click, Digit10.Click, Digit9.Click, Digit8.Click, Digit7.Click, Digit6.Click, Digit5.Click, Digit4.Click, Digit3.Click, Digit2.Click, Digit1.Click, Digit0.Click
        On Error GoTo errorHandler
        ' The name is read from its sixth character on: Digit7 gives 7, Digit10 gives 10, which
        ' picks "*" below, and Digit11 picks "#".
        Dim d As Integer = Val(Mid(sender.name, 6))
        Dim digit As String = Mid("0123456789*#", d + 1, 1)
        Device.SendDTMF(ConnectionId, digit)
        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  frmDigits.Digit_Click")
        Resume Next
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        On Error GoTo errorHandler
        Close()
        Exit Sub
errorHandler:
        DealError(Err.Description & "  @  frmDigits.btnClose_Click")
        Resume Next
    End Sub
End Class
