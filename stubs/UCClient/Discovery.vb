' Stands in for the server discovery of the unified-communications server: its answer to a
' client's "FindServer" request (a UTF-16 XML packet sent by UDP to port 21059). This stand-in
' listens on the loopback address only; it starts with the first use of Session, and when the
' port is already taken (another instance answers there) it stays silent.

Namespace UCClient

    Partial Public Class Session

        Private Const DiscoveryPort As Integer = 21059
        Private Shared s_Discovery As System.Net.Sockets.UdpClient

        Shared Sub New()
            Try
                s_Discovery = New System.Net.Sockets.UdpClient(New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, DiscoveryPort))
            Catch ex As System.Net.Sockets.SocketException
                Exit Sub
            End Try
            Dim oThread As New System.Threading.Thread(AddressOf DiscoveryListen)
            oThread.IsBackground = True
            oThread.Name = "Server discovery"
            oThread.Start()
        End Sub

        ' Answers every FindServer request to its sender with the server's address and name.
        Private Shared Sub DiscoveryListen()
            Do
                Dim xFrom As New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, 0)
                Dim abData() As Byte
                Try
                    abData = s_Discovery.Receive(xFrom)
                Catch ex As System.Net.Sockets.SocketException
                    Exit Sub
                End Try
                Dim xRequest As dbPacket = UCDatabase.StringToPacket(System.Text.Encoding.Unicode.GetString(abData))
                If Not xRequest.Valid OrElse UCase(CStr(xRequest.Value("command"))) <> "FINDSERVER" Then Continue Do

                ' The server of the loaded data (Session.Current), else this machine.
                Dim oSession As Session = Current
                Dim xAnswer As New dbPacket("packet")
                xAnswer.Value("command") = "ServerFound"
                xAnswer.Value("address") = If(oSession Is Nothing, "127.0.0.1", oSession.LocalIP)
                xAnswer.Value("name") = If(oSession Is Nothing, Environment.MachineName, CStr(oSession.m_Server.Value("Name", Environment.MachineName)))
                Dim abAnswer() As Byte = System.Text.Encoding.Unicode.GetBytes(xAnswer.OuterXml)
                Try
                    s_Discovery.Send(abAnswer, abAnswer.Length, xFrom)
                Catch ex As System.Net.Sockets.SocketException
                End Try
            Loop
        End Sub

    End Class

End Namespace
