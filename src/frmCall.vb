' Shows the details of one call, chosen by Id, when the form loads. On load it asks the session
' for the call with the GetCall command. It copies the numbers, contact names, direction,
' durations, start time and trunk into the fields and pictures, and adds one grid row for each
' entry under Connections. Duration and Direction turn raw packet values into display text for
' both the fields and the grid.
Imports System
Imports UCClient
Partial Public Class frmCall
  ''' <summary>
  ''' Must be set before the form loads, because Load builds the CallId request from it.
  ''' </summary>
  Public Id As String = ""

  Private Sub frmCall_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    On Error GoTo ErrorHandler
    Dim oResult As dbResult
    Dim oPkt As dbPacket = Nothing

    Translate(Me)
    oResult = gSession.dbCommand("SESSION", "GetCall", New dbPacket("Packet", "CallId=" & Id))
    ' If the command fails, nothing is filled in and the form opens blank.
    If (oResult.Success() = True) Then
      oPkt = oResult.Packet.SubPacket("Call", False)

      txtCalled.Text = oPkt.Value("CalledTel", Nothing)
      txtCalledName.Left = txtCalled.Right + 5
      txtCalledName.Text = oPkt.Value("CalledContact\Name", Nothing)

      txtCaller.Text = oPkt.Value("CallerTel", Nothing)
      txtCallerName.Left = txtCaller.Right + 5
      txtCallerName.Text = oPkt.Value("CallerContact\Name", Nothing)

      txtConnected.Text = Duration(oPkt.Value("DurationConnected", Nothing))
      ' Only these header fields use the Missed flag; the grid rows below always pass False, so a
      ' connection is never shown as missed.
      txtDir.Text = Direction(oPkt.Value("Direction", Nothing), IsTrue(oPkt.Value("Missed", Nothing)))
      txtDuration.Text = Duration(oPkt.Value("DurationTotal", Nothing))
      txtHeld.Text = Duration(oPkt.Value("DurationHeld", Nothing))
      txtOther.Text = Duration(oPkt.Value("DurationOther", Nothing))
      txtRinging.Text = Duration(oPkt.Value("DurationRinging", Nothing))
      txtStart.Text = Format(CDate(oPkt.Value("Start", Nothing)), "G")
      txtTrunk.Text = oPkt.Value("Trunk", Nothing)

      picCalled.Image = EntityPicture("Contact", oPkt.Value("CalledContact\ClassType", Nothing), 0)
      picCaller.Image = EntityPicture("Contact", oPkt.Value("CallerContact\ClassType", Nothing), 0)
      picDir.Image = EntityPicture("Direction", oPkt.Value("Direction", Nothing), 0)

      Dim oRow As dbPacket
      For Each oRow In oPkt.SubPacket("Connections", False).SubPackets
        Grid.Rows.Add(EntityPicture("Direction", oRow.Value("Direction", Nothing), 0),
        Format(CDate(oRow.Value("Start", Nothing)), "t"),
        oRow.Value("ContactTel", Nothing),
        oRow.Value("Contact\Name", Nothing),
        Direction(oRow.Value("Direction", Nothing), False),
        Duration(oRow.Value("DurationTotal", Nothing)))
      Next
    End If
    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  frmCall.Load")
    ' Resume Next goes on at the statement after the one that failed, so a bad field is reported
    ' and the remaining fields still load.
    Resume Next
  End Sub
  Function Duration(ByVal sDuration As String) As String
    Dim lDuration As Integer
    On Error GoTo ErrorHandler

    ' Val reads the leading number, so "125" gives 125, while empty or non-numeric text gives 0
    ' and shows "-".
    lDuration = Val(sDuration)
    If lDuration = 0 Then
      Duration = "-"
    Else
      Duration = gTranslate.TranslateDuration(lDuration, 2, False)
    End If
    Exit Function

ErrorHandler:
    DealError(Err.Description & "  @  frmCall.Duration")
    Resume Next
  End Function

  Function Direction(ByVal sDir As String, ByVal bMissed As Boolean) As String
    On Error GoTo ErrorHandler

    ' Only the first letter counts, in any case: "outbound" maps to "O", giving "Outbound", or "No
    ' answer" when missed.
    Select Case UCase(Mid(sDir, 1, 1))
      Case "I"
        sDir = IIf(bMissed, "Missed", "Inbound")
      Case "N"
        sDir = IIf(bMissed, "Missed", "Internal")
      Case "O"
        sDir = IIf(bMissed, "No answer", "Outbound")
      Case Else
        sDir = IIf(bMissed, "Missed", "Unknown")
    End Select
    Direction = Translate(sDir, False, "", "")
    Exit Function

ErrorHandler:
    DealError(Err.Description & "  @  frmCall.Direction")
    Resume Next
  End Function

  Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
    On Error GoTo ErrorHandler

    Me.Close()
    Exit Sub

ErrorHandler:
    DealError(Err.Description & "  @  frmCall.btnClose_Click")
    Resume Next
  End Sub
End Class
