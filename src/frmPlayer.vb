Public Class frmPlayer

    Public Sub PlayCall(ByVal sCallId As String)
        On Error GoTo ErrorHandler
        Dim oCall As UCClient.dbResult
        oCall = gSession.GetCallData(sCallId)
        Dim sFile As String

        ' The first connection with a recording is played (one player, one file). It gets the call's
        ' Path and FilenameFormat copied onto it, so the player receives everything in one packet.
        With oCall.Packet.SubPacket("Call")
            For Each x As UCClient.dbPacket In .SubPacket("Connections").SubPackets()
                sFile = x.Value("Filename")
                If Len(sFile) > 0 Then
                    x.Value("Path") = .Value("Path")
                    x.Value("FilenameFormat") = .Value("FilenameFormat")
                    Me.PlayConnection(x)
                    Exit For
                End If
            Next
        End With

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmPlayer.PlayCall")
        Resume Next
    End Sub
    Public Sub PlayConnection(ByVal xConnection As UCClient.dbPacket)
        On Error GoTo ErrorHandler
        Me.Show()
        ' Setting TopMost and clearing it again brings the dialog to the front without leaving it
        ' on top.
        Me.TopMost = True ' Bring it to the screen     
        Me.TopMost = False
        Me.Player.Play(xConnection)
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmPlayer.PlayCall2")
        Resume Next
    End Sub
End Class
