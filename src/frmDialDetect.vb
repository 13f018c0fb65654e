''' <summary>
''' Adds a dialing rule: the rule editor of frmDialRec, started empty, whose result is returned the
''' way frmRecDetect returns recording rules: "Add" holds the new rule and Modify\ApplicationOn
''' turns application dialing on.
''' </summary>
Public Class frmDialDetect
    Inherits frmDialRec

    Public Function AttemptConfigure(ByVal sCaption As String, ByVal xConfig As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo ErrorHandler

        If Len(sCaption) = 0 Then sCaption = QT("Detect dialing text box")
        Dim xr As UCClient.dbResult = AttemptConfigureDial(sCaption, New UCClient.dbPacket("Textbox", "Type=Windows"))
        If Not xr.Success Then Return xr

        Dim xp As New UCClient.dbPacket("DialDetect")
        xp.Value("Modify\ApplicationOn") = "1"
        xp.SubPacket("Add", True).Append(xr.Packet)
        Return New UCClient.dbResult("SUCCESS", xp)

ErrorHandler:
        DealError(Err.Description & "  @  frmDialDetect.AttemptConfigure")
        Resume Next
    End Function

End Class
