' Stands in for the outside world of the phone switch: the other parties of calls and chats are
' not on this machine, so a Device initialized with a "DropFolder" watches that folder and plays
' each XML file dropped there into the switch, then deletes it. The root element names the event:
'   <Call><From>number or extension</From><Name>caller name</Name><To>extension</To></Call>
'   <Answer><Extension>extension</Extension></Answer>      (no Extension: the call this line makes)
'   <Hangup><Extension>ext</Extension></Hangup> or <Hangup><Tel>number</Tel></Hangup>
'                                                          (neither: the other party of this line's call)
'   <Message><From>user</From><To>user</To><Body>text</Body><ThreadMessageId>id</ThreadMessageId></Message>
'   <Presence><Extension>ext</Extension> or <User>user</User>, then field values such as
'             <State>OFFHOOK</State> <UserState>BUSY</UserState> <AbsenceText>..</AbsenceText></Presence>
' To defaults to this line (its extension, its user). Files are played in name order.

Namespace UCClient

    Friend Class DeviceDropFolder
        Private Shared s_Folders As New Dictionary(Of String, DeviceDropFolder)(StringComparer.OrdinalIgnoreCase)
        Private m_Device As Device
        Private m_Folder As String
        Private m_Watcher As System.IO.FileSystemWatcher
        Private m_Timer As System.Threading.Timer
        Private ReadOnly m_ScanLock As New Object
        Private m_Playing As New List(Of String)

        ' One watcher per folder; the latest device to ask for a folder gets its files.
        Friend Shared Function Watch(ByVal oDevice As Device, ByVal sFolder As String) As DeviceDropFolder
            Dim sFull As String = System.IO.Path.GetFullPath(sFolder)
            SyncLock s_Folders
                Dim oDrop As DeviceDropFolder = Nothing
                If s_Folders.TryGetValue(sFull, oDrop) Then
                    oDrop.m_Device = oDevice
                Else
                    oDrop = New DeviceDropFolder(oDevice, sFull)
                    s_Folders(sFull) = oDrop
                End If
                Return oDrop
            End SyncLock
        End Function

        Private Sub New(ByVal oDevice As Device, ByVal sFolder As String)
            m_Device = oDevice
            m_Folder = sFolder
            System.IO.Directory.CreateDirectory(m_Folder)
            Try
                m_Watcher = New System.IO.FileSystemWatcher(m_Folder, "*.xml")
                AddHandler m_Watcher.Created, AddressOf Watcher_Changed
                AddHandler m_Watcher.Renamed, AddressOf Watcher_Changed
                m_Watcher.EnableRaisingEvents = True
            Catch ex As Exception
                oDevice.Log("Drop folder watch: " & ex.Message & " (polling only)")
            End Try
            m_Timer = New System.Threading.Timer(AddressOf Scan, Nothing, 200, 1000)
        End Sub

        Private Sub Watcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs)
            Scan(Nothing)
        End Sub

        Private Sub Scan(ByVal state As Object)
            If Not System.Threading.Monitor.TryEnter(m_ScanLock) Then Exit Sub
            Try
                If Not System.IO.Directory.Exists(m_Folder) Then Exit Sub
                Dim sFiles() As String = System.IO.Directory.GetFiles(m_Folder, "*.xml")
                Array.Sort(sFiles, StringComparer.Ordinal)
                For Each sFile As String In sFiles
                    SyncLock m_Playing
                        If m_Playing.Contains(sFile) Then Continue For
                    End SyncLock
                    Dim xDoc As New XmlDocument
                    Try
                        xDoc.Load(sFile)
                    Catch ex As Exception
                        ' Probably still being written; a file that stays unreadable is dropped.
                        If DateDiff(DateInterval.Second, System.IO.File.GetLastWriteTime(sFile), Now) > 10 Then
                            m_Device.Log("Drop file " & System.IO.Path.GetFileName(sFile) & " unreadable: " & ex.Message)
                            Remove(sFile)
                        End If
                        Continue For
                    End Try
                    SyncLock m_Playing
                        m_Playing.Add(sFile)
                    End SyncLock
                    Dim oArgs As Object() = {sFile, xDoc}
                    If m_Device.Context IsNot Nothing Then
                        m_Device.Context.Post(AddressOf PlayFile, oArgs)
                    Else
                        PlayFile(oArgs)
                    End If
                Next
            Catch ex As Exception
                m_Device.Log("Drop folder: " & ex.Message)
            Finally
                System.Threading.Monitor.Exit(m_ScanLock)
            End Try
        End Sub

        Private Sub Remove(ByVal sFile As String)
            Try
                System.IO.File.Delete(sFile)
            Catch ex As Exception
                m_Device.Log("Drop file " & System.IO.Path.GetFileName(sFile) & " not deleted: " & ex.Message)
            End Try
        End Sub

        Private Sub PlayFile(ByVal state As Object)
            Dim sFile As String = CStr(state(0))
            Try
                Play(New dbPacket(CType(state(1), XmlDocument).DocumentElement), System.IO.Path.GetFileName(sFile))
            Catch ex As Exception
                m_Device.Log("Drop file " & System.IO.Path.GetFileName(sFile) & ": " & ex.Message)
            Finally
                Remove(sFile)
                SyncLock m_Playing
                    m_Playing.Remove(sFile)
                End SyncLock
            End Try
        End Sub

        Private Sub Play(ByVal x As dbPacket, ByVal sFile As String)
            Dim oSwitch As DeviceSwitch = m_Device.Switch
            Dim oSession As Session = oSwitch.Session
            m_Device.Run("Drop " & sFile & " (" & x.Name & ")",
                Function(xLine)
                    Dim sError As String = ""
                    Select Case UCase(x.Name)
                        Case "CALL"
                            oSwitch.Incoming(x.Value("From"), x.Value("Name"), x.Value("To", xLine.Value("ShortName")), sError)
                        Case "ANSWER"
                            Dim xRinging As dbPacket = Nothing
                            If x.HasValue("Extension") Then
                                Dim xDev As dbPacket = oSwitch.DeviceByTel(x.Value("Extension"))
                                If xDev IsNot Nothing Then xRinging = oSwitch.FindConn(xDev.Id, "*", "RINGING")
                            Else
                                Dim xMine As dbPacket = oSwitch.FindConn(xLine.Id, "*", "DIALING")
                                If xMine IsNot Nothing Then xRinging = oSwitch.Conn(xMine.Value("PeerConnectionId"))
                            End If
                            If xRinging Is Nothing Then Return "Nothing to answer"
                            oSwitch.Answer(xRinging)
                        Case "HANGUP"
                            If x.HasValue("Extension") Then
                                Dim xDev As dbPacket = oSwitch.DeviceByTel(x.Value("Extension"))
                                If xDev Is Nothing Then Return "Unknown extension " & x.Value("Extension")
                                For Each xConn As dbPacket In oSwitch.Connections(xDev.Id)
                                    oSwitch.Clear(xConn, True)
                                Next
                            ElseIf x.HasValue("Tel") Then
                                For Each xConn As dbPacket In New List(Of dbPacket)(oSession.Rows("CONNECTION"))
                                    If Not xConn.HasValue("PeerConnectionId") AndAlso DeviceSwitch.Dialable(xConn.Value("RemoteTel")) = DeviceSwitch.Dialable(x.Value("Tel")) Then oSwitch.Clear(xConn, False)
                                Next
                            Else
                                Dim xMine As dbPacket = oSwitch.FindConn(xLine.Id, "*")
                                If xMine Is Nothing Then Return "No call to end"
                                oSwitch.Clear(xMine, True)
                            End If
                        Case "MESSAGE"
                            Dim xFrom As dbPacket = oSwitch.FindBy("USER", "ShortName", x.Value("From"))
                            If xFrom Is Nothing Then Return "Unknown user " & x.Value("From")
                            Dim xTo As dbPacket = m_Device.LineUser()
                            oSwitch.PostMessage(xFrom, x.Value("To", If(xTo Is Nothing, "", xTo.Value("ShortName"))), x.Value("Body"), x.Value("ThreadMessageId"), sError)
                        Case "PRESENCE"
                            Dim xValues As New dbPacket("Values")
                            For Each xSub As dbPacket In x.SubPackets
                                If Not DeviceSwitch.SameText(xSub.Name, "Extension") AndAlso Not DeviceSwitch.SameText(xSub.Name, "User") Then xValues.SubPacket(xSub.Name, True) = xSub
                            Next
                            ' The values go to the extension's row and its user's row alike, whichever of the two the drop names.
                            Dim xDev As dbPacket = Nothing
                            Dim xUser As dbPacket = Nothing
                            If x.HasValue("Extension") Then
                                xDev = oSwitch.FindBy("DEVICE", "ShortName", x.Value("Extension"))
                                If xDev Is Nothing Then Return "Unknown extension " & x.Value("Extension")
                            End If
                            If x.HasValue("User") Then
                                xUser = oSwitch.FindBy("USER", "ShortName", x.Value("User"))
                                If xUser Is Nothing Then Return "Unknown user " & x.Value("User")
                                If xDev Is Nothing Then xDev = oSwitch.FindBy("DEVICE", "ShortName", xUser.Value("CurrentTel"))
                            End If
                            If xUser Is Nothing Then xUser = oSwitch.UserOfDevice(xDev)
                            If xDev IsNot Nothing Then oSession.UpdateRow("DEVICE", xDev.Id, xValues)
                            If xUser IsNot Nothing Then oSession.UpdateRow("USER", xUser.Id, xValues)
                            ' The line's account update goes out once its extension's or its user's row has changed.
                            Dim xMe As dbPacket = m_Device.LineUser()
                            If (xDev IsNot Nothing AndAlso xDev.Id = xLine.Id) OrElse (xUser IsNot Nothing AndAlso xMe IsNot Nothing AndAlso xUser.Id = xMe.Id) Then m_Device.QueueAccount(xLine.Id)
                        Case Else
                            Return "Unknown event " & x.Name
                    End Select
                    Return sError
                End Function, False)
        End Sub

    End Class

End Namespace
