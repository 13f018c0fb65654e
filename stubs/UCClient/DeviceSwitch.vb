' Stands in for the phone switch behind the devices of the outside UCClient library. One switch per
' server session: it keeps the live calls as CONNECTION rows of the session's tables (one row per
' extension taking part), the line state of each extension in its DEVICE row, writes a
' CONNECTIONHISTORY row for every finished connection, and tells the Device objects of the
' extensions concerned (DeviceEvent). The other party of a call is either another extension of the
' data (it rings there) or an outside number (it connects at once).

Namespace UCClient

    Friend Class DeviceSwitch
        Friend ReadOnly Lock As New Object
        Private m_Session As Session
        Private m_Devices As New List(Of Device)
        Private m_Events As New List(Of KeyValuePair(Of String, dbPacket))
        Private m_TouchedConns As New List(Of String)
        Private m_TouchedDevs As New List(Of String)

        Friend Sub New(ByVal oSession As Session)
            m_Session = oSession
        End Sub

        Friend ReadOnly Property Session As Session
            Get
                Return m_Session
            End Get
        End Property

        Friend Sub Attach(ByVal oDevice As Device)
            SyncLock Lock
                If Not m_Devices.Contains(oDevice) Then m_Devices.Add(oDevice)
            End SyncLock
        End Sub

        ' ---- lookups ----

        Friend Shared Function SameText(ByVal a As Object, ByVal b As Object) As Boolean
            Return String.Equals(CStr(a), CStr(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Friend Shared Function IsOn(ByVal sValue As String) As Boolean
            Select Case UCase(Trim(sValue))
                Case "ON", "1", "TRUE", "YES", "Y" : Return True
            End Select
            Return False
        End Function

        ' The characters a switch dials: digits, "+", "*" and "#".
        Friend Shared Function Dialable(ByVal sTel As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In CStr(sTel)
                If Char.IsDigit(c) OrElse c = "+"c OrElse c = "*"c OrElse c = "#"c Then sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        Friend Function FindBy(ByVal sTable As String, ByVal sField As String, ByVal sValue As String) As dbPacket
            If Len(Trim(sValue)) = 0 Then Return Nothing
            For Each xRow As dbPacket In m_Session.Rows(sTable)
                If SameText(xRow.Value(sField), Trim(sValue)) Then Return xRow
            Next
            Return Nothing
        End Function

        ' The DEVICE row of an extension number, or of the extension of a user named by ShortName.
        Friend Function DeviceByTel(ByVal sTel As String) As dbPacket
            Dim xDev As dbPacket = FindBy("DEVICE", "ShortName", sTel)
            If xDev Is Nothing Then
                Dim xUser As dbPacket = FindBy("USER", "ShortName", sTel)
                If xUser IsNot Nothing Then xDev = FindBy("DEVICE", "ShortName", xUser.Value("CurrentTel"))
            End If
            Return xDev
        End Function

        Friend Function UserOfDevice(ByVal xDev As dbPacket) As dbPacket
            If xDev Is Nothing Then Return Nothing
            Return FindBy("USER", "CurrentTel", xDev.Value("ShortName"))
        End Function

        Friend Function Conn(ByVal sId As String) As dbPacket
            If Len(sId) = 0 Then Return Nothing
            Return m_Session.FindRow("CONNECTION", sId)
        End Function

        Friend Function Connections(ByVal sDeviceId As String) As List(Of dbPacket)
            Dim lResult As New List(Of dbPacket)
            For Each xRow As dbPacket In m_Session.Rows("CONNECTION")
                If SameText(xRow.Value("DeviceId"), sDeviceId) Then lResult.Add(xRow)
            Next
            Return lResult
        End Function

        Private Shared Function Rank(ByVal sState As String) As Integer
            Select Case UCase(sState)
                Case "CONNECTED", "CONFERENCED", "DIALING" : Return 0
                Case "RINGING" : Return 1
                Case Else : Return 2
            End Select
        End Function

        ' A connection of the device: sId itself, or for "" / "*" the current one (active before
        ' ringing before held); only connections in one of sStates (comma list, "" = any).
        Friend Function FindConn(ByVal sDeviceId As String, ByVal sId As String, Optional ByVal sStates As String = "") As dbPacket
            Dim xBest As dbPacket = Nothing
            For Each xRow As dbPacket In Connections(sDeviceId)
                If Len(sId) > 0 AndAlso sId <> "*" AndAlso Not SameText(xRow.Id, sId) Then Continue For
                If Len(sStates) > 0 AndAlso InStr("," & UCase(Replace(sStates, " ", "")) & ",", "," & UCase(xRow.Value("State")) & ",") = 0 Then Continue For
                If xBest Is Nothing OrElse Rank(xRow.Value("State")) < Rank(xBest.Value("State")) Then xBest = xRow
            Next
            Return xBest
        End Function

        ' The contact of a telephone number: the extension's user or device, a directory
        ' (COMPANY) entry with that number, or just the number.
        Friend Function Contact(ByVal sTel As String, Optional ByVal sName As String = "") As dbPacket
            Dim xContact As New dbPacket("Contact")
            For Each sKey As String In New String() {"Id", "ShortName", "Name", "DisplayName", "ClassType", "Photo"}
                xContact.Value(sKey) = ""
            Next
            xContact.Value("Tel") = sTel
            xContact.Value("DisplayTel") = sTel
            Dim xDev As dbPacket = FindBy("DEVICE", "ShortName", sTel)
            If xDev IsNot Nothing Then
                Dim xUser As dbPacket = UserOfDevice(xDev)
                xContact.Value("Id") = If(xUser IsNot Nothing, xUser.Id, xDev.Id)
                xContact.Value("ShortName") = If(xUser IsNot Nothing, xUser.Value("ShortName"), xDev.Value("ShortName"))
                sName = If(xUser IsNot Nothing, xUser.Value("Name"), xDev.Value("Name"))
                xContact.Value("ClassType") = xDev.Value("ClassType", "DE")
            ElseIf Len(Dialable(sTel)) > 2 Then
                For Each xRow As dbPacket In m_Session.Rows("COMPANY")
                    For Each xNumber As dbPacket In xRow.SubPacket("Telephone").SubPackets
                        If Dialable(xNumber.InnerText) = Dialable(sTel) Then
                            xContact.Value("Id") = xRow.Id
                            If Len(sName) = 0 Then sName = xRow.Value("DisplayName", xRow.Value("Name"))
                            If xRow.HasValue("Photo") Then xContact.Value("Photo") = xRow.Value("Photo")
                            Exit For
                        End If
                    Next
                    If xContact.HasValue("Id") Then Exit For
                Next
            End If
            If Len(sName) > 0 Then
                xContact.Value("Name") = sName
                xContact.Value("DisplayName") = sName
            End If
            Return xContact
        End Function

        ' Where a call to sDest goes: the DEVICE row of an extension (following its forwarding; an
        ' extension with DND refuses), or Nothing with sTel set to the outside number.
        Friend Function Route(ByVal sDest As String, ByRef sTel As String, ByRef sError As String) As dbPacket
            Dim sTarget As String = Trim(CStr(sDest))
            For nHop As Integer = 1 To 5
                Dim xDev As dbPacket = DeviceByTel(sTarget)
                If xDev Is Nothing Then
                    sTel = Dialable(sTarget)
                    If Len(sTel) = 0 Then sError = "Invalid destination: " & sTarget
                    Return Nothing
                End If
                sTel = xDev.Value("ShortName")
                If IsOn(xDev.Value("DndState")) Then
                    sError = "Extension " & sTel & " does not want to be disturbed"
                    Return Nothing
                End If
                Dim sForward As String = xDev.Value("ForwardState")
                If Len(sForward) = 0 OrElse UCase(sForward) = "OFF" Then Return xDev
                sTarget = sForward
            Next
            sError = "Forwarding loop at " & sTarget
            Return Nothing
        End Function

        ' ---- changes ----

        Private Sub TouchConn(ByVal sId As String)
            If Not m_TouchedConns.Contains(sId) Then m_TouchedConns.Add(sId)
        End Sub

        Private Sub TouchDev(ByVal sDeviceId As String)
            If Not m_TouchedDevs.Contains(sDeviceId) Then m_TouchedDevs.Add(sDeviceId)
        End Sub

        Friend Sub Queue(ByVal sDeviceId As String, ByVal sEvent As String, ByVal xPacket As dbPacket)
            xPacket.Value("Event") = sEvent
            m_Events.Add(New KeyValuePair(Of String, dbPacket)(sDeviceId, xPacket))
        End Sub

        Private Sub Update(ByVal xConn As dbPacket, ByVal xValues As dbPacket)
            m_Session.UpdateRow("CONNECTION", xConn.Id, xValues)
            TouchConn(xConn.Id)
            TouchDev(xConn.Value("DeviceId"))
        End Sub

        Private Sub SetState(ByVal xConn As dbPacket, ByVal sState As String)
            Dim xValues As New dbPacket("CONNECTION")
            xValues.Value("State") = sState
            If sState = "CONNECTED" AndAlso Not xConn.HasValue("ConnectTime") Then xValues.Value("ConnectTime") = Now
            If (sState = "HELD" OrElse sState = "HELDXFER") AndAlso Not xConn.HasValue("HeldSince") Then xValues.Value("HeldSince") = Now
            If sState <> "HELD" AndAlso sState <> "HELDXFER" AndAlso xConn.HasValue("HeldSince") Then
                xValues.Value("HeldSeconds") = Val(xConn.Value("HeldSeconds")) + Seconds(xConn.Value("HeldSince"))
                xValues.Value("HeldSince") = ""
            End If
            Update(xConn, xValues)
        End Sub

        Private Shared Function Seconds(ByVal vSince As Object) As Long
            If Len(CStr(vSince)) = 0 Then Return 0
            Return Math.Max(0, CLng(DateDiff(DateInterval.Second, CDate(vSince), Now)))
        End Function

        Private Function NewConn(ByVal xDev As dbPacket, ByVal sDirection As String, ByVal sState As String, ByVal sCallId As String, ByVal xCaller As dbPacket, ByVal xCalled As dbPacket, ByVal sRemoteTel As String) As dbPacket
            Dim xRow As New dbPacket("CONNECTION")
            xRow.Value("Id") = ""
            xRow.Value("DeviceId") = xDev.Id
            xRow.Value("CallId") = sCallId
            xRow.Value("Direction") = sDirection
            xRow.Value("State") = sState
            xRow.Value("Start") = Now
            If sState = "CONNECTED" Then xRow.Value("ConnectTime") = Now
            xRow.Value("ContactTel") = xDev.Value("ShortName")
            xRow.SubPacket("Contact", True) = Contact(xDev.Value("ShortName"))
            xRow.Value("RemoteTel") = sRemoteTel
            xRow.Value("PeerConnectionId") = ""
            xRow.Value("HeldConnectionId") = ""
            xRow.SubPacket("Call\CallerContact", True) = xCaller.Clone("CallerContact")
            xRow.SubPacket("Call\CalledContact", True) = xCalled.Clone("CalledContact")
            xRow.Value("Call\CallId") = sCallId
            xRow = m_Session.AddRow("CONNECTION", xRow)
            TouchConn(xRow.Id)
            TouchDev(xDev.Id)
            Return xRow
        End Function

        ' The contact of the other party as the connection sees it.
        Private Shared Function OtherContact(ByVal xConn As dbPacket) As dbPacket
            Return xConn.SubPacket(If(UCase(xConn.Value("Direction")) = "I", "Call\CallerContact", "Call\CalledContact"))
        End Function

        ' Values that make xConn's other party sTel (contact xContact) linked to sPeerId.
        Private Shared Function OtherParty(ByVal xConn As dbPacket, ByVal sTel As String, ByVal xContact As dbPacket, ByVal sPeerId As String) As dbPacket
            Dim xValues As New dbPacket("CONNECTION")
            Dim xCall As dbPacket = xConn.SubPacket("Call").Clone("Call")
            Dim sName As String = If(UCase(xConn.Value("Direction")) = "I", "CallerContact", "CalledContact")
            xCall.SubPacket(sName, True) = xContact.Clone(sName)
            xValues.SubPacket("Call", True) = xCall
            xValues.Value("RemoteTel") = sTel
            xValues.Value("PeerConnectionId") = sPeerId
            Return xValues
        End Function

        ' A new call from extension xDev to sDest; returns the caller's connection.
        Friend Function Originate(ByVal xDev As dbPacket, ByVal sDest As String, ByVal sHeldId As String, ByRef sError As String) As dbPacket
            Dim sTel As String = ""
            Dim xTarget As dbPacket = Route(sDest, sTel, sError)
            If Len(sError) > 0 Then Return Nothing
            If xTarget IsNot Nothing AndAlso xTarget.Id = xDev.Id Then
                sError = "Extension " & sTel & " cannot call itself"
                Return Nothing
            End If
            Dim sCallId As String = Guid.NewGuid().ToString()
            Dim xCallerContact As dbPacket = Contact(xDev.Value("ShortName"))
            Dim xCalled As dbPacket = Contact(sTel)
            Dim xMine As dbPacket = NewConn(xDev, "O", If(xTarget Is Nothing, "CONNECTED", "DIALING"), sCallId, xCallerContact, xCalled, sTel)
            If Len(sHeldId) > 0 Then
                Dim xValues As New dbPacket("CONNECTION")
                xValues.Value("HeldConnectionId") = sHeldId
                Update(xMine, xValues)
            End If
            If xTarget IsNot Nothing Then
                Dim xTheirs As dbPacket = NewConn(xTarget, "I", "RINGING", sCallId, xCallerContact, xCalled, xDev.Value("ShortName"))
                Link(xMine, xTheirs)
            End If
            Return Conn(xMine.Id)
        End Function

        Private Sub Link(ByVal xA As dbPacket, ByVal xB As dbPacket)
            Dim xValues As New dbPacket("CONNECTION")
            xValues.Value("PeerConnectionId") = xB.Id
            Update(xA, xValues)
            xValues = New dbPacket("CONNECTION")
            xValues.Value("PeerConnectionId") = xA.Id
            Update(xB, xValues)
        End Sub

        ' A call from an outside number (or from an extension) to extension sTo.
        Friend Function Incoming(ByVal sFrom As String, ByVal sName As String, ByVal sTo As String, ByRef sError As String) As dbPacket
            Dim xFromDev As dbPacket = FindBy("DEVICE", "ShortName", sFrom)
            If xFromDev IsNot Nothing Then
                Dim xMine As dbPacket = Originate(xFromDev, sTo, "", sError)
                If xMine Is Nothing Then Return Nothing
                Return Conn(xMine.Value("PeerConnectionId"))
            End If
            Dim sTel As String = ""
            Dim xTarget As dbPacket = Route(sTo, sTel, sError)
            If Len(sError) > 0 Then Return Nothing
            If xTarget Is Nothing Then
                sError = "Call from " & sFrom & " forwarded out to " & sTel
                Return Nothing
            End If
            Return NewConn(xTarget, "I", "RINGING", Guid.NewGuid().ToString(), Contact(Dialable(sFrom), sName), Contact(sTel), Dialable(sFrom))
        End Function

        Friend Sub Answer(ByVal xConn As dbPacket)
            HoldOthers(xConn)
            SetState(xConn, "CONNECTED")
            Dim xPeer As dbPacket = Conn(xConn.Value("PeerConnectionId"))
            If xPeer IsNot Nothing AndAlso UCase(xPeer.Value("State")) = "DIALING" Then SetState(xPeer, "CONNECTED")
        End Sub

        ' Puts the other active calls of the connection's extension on hold.
        Friend Sub HoldOthers(ByVal xConn As dbPacket)
            For Each xOther As dbPacket In Connections(xConn.Value("DeviceId"))
                If xOther.Id <> xConn.Id AndAlso UCase(xOther.Value("State")) = "CONNECTED" Then SetState(xOther, "HELD")
            Next
        End Sub

        Friend Sub Hold(ByVal xConn As dbPacket, ByVal sState As String)
            SetState(xConn, sState)
        End Sub

        Friend Sub Unhold(ByVal xConn As dbPacket)
            HoldOthers(xConn)
            SetState(xConn, "CONNECTED")
        End Sub

        Friend Sub SetValue(ByVal xConn As dbPacket, ByVal sName As String, ByVal vValue As Object)
            Dim xValues As New dbPacket("CONNECTION")
            xValues.Value(sName) = vValue
            Update(xConn, xValues)
        End Sub

        ' Ends a connection: writes its history, removes it and, with bFar, also ends the other
        ' extension's side of the call.
        Friend Sub Clear(ByVal xConn As dbPacket, ByVal bFar As Boolean)
            If xConn Is Nothing Then Exit Sub
            xConn = Conn(xConn.Id)
            If xConn Is Nothing Then Exit Sub
            Dim sDeviceId As String = xConn.Value("DeviceId")
            Dim xHistory As dbPacket = History(xConn)
            m_Session.RemoveRow("CONNECTION", xConn.Id)
            xHistory = m_Session.AddRow("CONNECTIONHISTORY", xHistory)
            m_TouchedConns.Remove(xConn.Id)
            TouchDev(sDeviceId)
            Queue(sDeviceId, "ConnectionComplete", xHistory.Clone(""))
            Queue(sDeviceId, "ConnectionRemove", Packet(xConn))
            For Each xOther As dbPacket In Connections(sDeviceId)
                If SameText(xOther.Value("HeldConnectionId"), xConn.Id) Then SetValue(xOther, "HeldConnectionId", "")
            Next
            If bFar Then Clear(Conn(xConn.Value("PeerConnectionId")), False)
        End Sub

        ' The CONNECTIONHISTORY row of a finished connection (the format of the sample data):
        ' ContactTel/Contact = this extension, Direction I/O or N between extensions, CallHistory
        ' = the call's values.
        Private Function History(ByVal xConn As dbPacket) As dbPacket
            Dim xRow As New dbPacket("CONNECTIONHISTORY")
            Dim xDev As dbPacket = m_Session.FindRow("DEVICE", xConn.Value("DeviceId"))
            Dim xUser As dbPacket = UserOfDevice(xDev)
            Dim nConnected As Long = Seconds(xConn.Value("ConnectTime"))
            Dim nTotal As Long = Seconds(xConn.Value("Start"))
            Dim bInternal As Boolean = xConn.HasValue("PeerConnectionId")
            Dim xCall As New dbPacket("CallHistory")
            xCall.Value("Start") = xConn.Value("Start")
            xCall.Value("Direction") = If(bInternal, "N", xConn.Value("Direction"))
            xCall.Value("DurationTotal") = nTotal
            xCall.Value("DurationRinging") = If(xConn.HasValue("ConnectTime"), nTotal - nConnected, nTotal)
            xCall.Value("DurationConnected") = nConnected
            xCall.Value("DurationHeld") = Val(xConn.Value("HeldSeconds")) + Seconds(xConn.Value("HeldSince"))
            xCall.Value("CallerTel") = xConn.Value("Call\CallerContact\Tel")
            xCall.Value("CalledTel") = xConn.Value("Call\CalledContact\Tel")
            xCall.Value("Missed") = If(xConn.HasValue("ConnectTime"), "0", "1")
            xCall.Value("Recorded") = "0"
            xCall.Value("External") = If(bInternal, "0", "1")
            xRow.Value("Id") = ""
            xRow.Value("CallHistoryId") = xConn.Value("CallId")
            xRow.Value("UserId") = If(xUser IsNot Nothing, xUser.Id, "")
            xRow.Value("DeviceId") = xConn.Value("DeviceId")
            xRow.Value("Start") = xCall.Value("Start")
            xRow.Value("Direction") = xCall.Value("Direction")
            xRow.Value("DurationTotal") = nTotal
            xRow.Value("ContactTel") = xConn.Value("ContactTel")
            xRow.SubPacket("Contact", True) = xConn.SubPacket("Contact").Clone("Contact")
            xRow.SubPacket("CallerContact", True) = xConn.SubPacket("Call\CallerContact").Clone("CallerContact")
            xRow.SubPacket("CalledContact", True) = xConn.SubPacket("Call\CalledContact").Clone("CalledContact")
            xRow.SubPacket("CallHistory", True) = xCall
            Return xRow
        End Function

        ' Moves the other party of xConn to sDest (deflect, blind transfer, pickup) and ends xConn.
        ' With bAnswered the new side is connected at once, else it rings.
        ' xDirect: the target extension itself, not routed (pickup).
        Friend Function Redirect(ByVal xConn As dbPacket, ByVal sDest As String, ByVal bAnswered As Boolean, ByRef sError As String, Optional ByVal xDirect As dbPacket = Nothing) As Boolean
            Dim sTel As String = ""
            Dim xTarget As dbPacket = xDirect
            If xDirect Is Nothing Then
                xTarget = Route(sDest, sTel, sError)
                If Len(sError) > 0 Then Return False
            Else
                sTel = xDirect.Value("ShortName")
            End If
            If xTarget IsNot Nothing AndAlso SameText(xTarget.Id, xConn.Value("DeviceId")) Then
                sError = "The call is already at extension " & sTel
                Return False
            End If
            Dim xPeer As dbPacket = Conn(xConn.Value("PeerConnectionId"))
            Dim xFar As dbPacket = OtherContact(xConn).Clone("Contact")
            Dim sFarTel As String = xConn.Value("RemoteTel")
            If xTarget IsNot Nothing Then
                Dim xNew As dbPacket = NewConn(xTarget, "I", If(bAnswered, "CONNECTED", "RINGING"), xConn.Value("CallId"), xFar, Contact(sTel), sFarTel)
                If bAnswered Then HoldOthers(xNew)
                If xPeer IsNot Nothing Then
                    Update(xPeer, OtherParty(xPeer, sTel, Contact(sTel), xNew.Id))
                    SetValue(xNew, "PeerConnectionId", xPeer.Id)
                    SetState(Conn(xPeer.Id), If(bAnswered, "CONNECTED", "DIALING"))
                End If
            ElseIf xPeer IsNot Nothing Then
                Update(xPeer, OtherParty(xPeer, sTel, Contact(sTel), ""))
                SetState(Conn(xPeer.Id), "CONNECTED")
            End If
            Clear(xConn, False)
            Return True
        End Function

        ' Connects the other parties of two connections of one extension and ends both (transfer).
        Friend Sub Join(ByVal xA As dbPacket, ByVal xB As dbPacket)
            Dim xPeerA As dbPacket = Conn(xA.Value("PeerConnectionId"))
            Dim xPeerB As dbPacket = Conn(xB.Value("PeerConnectionId"))
            Dim sTelA As String = xA.Value("RemoteTel")
            Dim sTelB As String = xB.Value("RemoteTel")
            Dim xContactA As dbPacket = OtherContact(xA).Clone("Contact")
            Dim xContactB As dbPacket = OtherContact(xB).Clone("Contact")
            If xPeerA IsNot Nothing Then
                Update(xPeerA, OtherParty(xPeerA, sTelB, xContactB, If(xPeerB Is Nothing, "", xPeerB.Id)))
                SetState(Conn(xPeerA.Id), If(xPeerB IsNot Nothing AndAlso UCase(xPeerB.Value("State")) = "RINGING", "DIALING", "CONNECTED"))
            End If
            If xPeerB IsNot Nothing Then
                Update(xPeerB, OtherParty(xPeerB, sTelA, xContactA, If(xPeerA Is Nothing, "", xPeerA.Id)))
                If UCase(xPeerB.Value("State")) <> "RINGING" Then SetState(Conn(xPeerB.Id), "CONNECTED")
            End If
            Clear(xA, False)
            Clear(xB, False)
        End Sub

        Friend Sub Conference(ByVal xHeld As dbPacket, ByVal xActive As dbPacket)
            For Each xConn As dbPacket In New dbPacket() {xHeld, xActive}
                SetState(xConn, "CONFERENCED")
                SetValue(xConn, "HeldConnectionId", "")
            Next
        End Sub

        ' ---- peers, messages, queries ----

        ' A DEVICE or USER row as a peer: Id "Device:<id>" or "User:<id>", Type "DEVUC.DEVICE" or
        ' "DEVUC.USER" (attribute Type DEVICE or USER), CurrentTel; a user without a line state of
        ' its own shows its extension's.
        Friend Function PeerPacket(ByVal sTable As String, ByVal xRow As dbPacket) As dbPacket
            Dim xPeer As dbPacket = xRow.Clone("Peer")
            xPeer.Remove("Password")
            xPeer.Value("EntityId") = xRow.Id
            xPeer.Value("Id") = If(sTable = "DEVICE", "Device:", "User:") & xRow.Id
            xPeer.Value("Type") = "DEVUC." & sTable
            xPeer.Attribute("Type") = sTable
            If sTable = "DEVICE" Then
                xPeer.Value("CurrentTel") = xRow.Value("ShortName")
            Else
                Dim xDev As dbPacket = FindBy("DEVICE", "ShortName", xRow.Value("CurrentTel"))
                If xDev IsNot Nothing Then
                    For Each sField As String In New String() {"State", "DirectionState", "ContactState", "DndState", "ForwardState", "MessageState", "AgentState"}
                        If Not xRow.HasValue(sField) Then xPeer.Value(sField) = xDev.Value(sField)
                    Next
                End If
            End If
            Return xPeer
        End Function

        ' The table and row of a peer id ("Device:<id>", "User:<id>", a row id or a ShortName).
        Friend Function PeerRow(ByVal sPeerId As String, ByRef sTable As String) As dbPacket
            Dim xRow As dbPacket = Nothing
            For Each sTry As String In New String() {"DEVICE", "USER"}
                Dim sPrefix As String = If(sTry = "DEVICE", "Device:", "User:")
                If sPeerId.StartsWith(sPrefix, StringComparison.OrdinalIgnoreCase) Then
                    sTable = sTry
                    Return m_Session.FindRow(sTry, sPeerId.Substring(Len(sPrefix)))
                End If
            Next
            For Each sTry As String In New String() {"DEVICE", "USER"}
                xRow = m_Session.FindRow(sTry, sPeerId)
                If xRow Is Nothing Then xRow = FindBy(sTry, "ShortName", sPeerId)
                If xRow IsNot Nothing Then sTable = sTry : Return xRow
            Next
            Return Nothing
        End Function

        Friend Function Peers(ByVal Filter As dbPacket) As dbPacket
            Dim xPeers As New dbPacket("Peers")
            Dim sType As String = If(Filter Is Nothing, "", UCase(CStr(Filter.Value("PeerType"))))
            For Each sTable As String In New String() {"DEVICE", "USER"}
                If Len(sType) > 0 AndAlso sType <> sTable AndAlso sType <> "DEVUC." & sTable AndAlso Not (sType = "EXTENSION" AndAlso sTable = "DEVICE") Then Continue For
                For Each xRow As dbPacket In m_Session.Rows(sTable)
                    If sType = "EXTENSION" AndAlso InStr(",DE,DA,", "," & UCase(xRow.Value("ClassType", "DE")) & ",") = 0 Then Continue For
                    Dim xPeer As dbPacket = PeerPacket(sTable, xRow)
                    If Matches(xPeer, Filter) Then xPeers.Append(xPeer)
                Next
            Next
            Return xPeers
        End Function

        ' The server's filter rules (Session.Matches); "All" and "PeerType" are no conditions.
        Friend Shared Function Matches(ByVal xRow As dbPacket, ByVal Filter As dbPacket) As Boolean
            If Filter Is Nothing OrElse Not Filter.Valid Then Return True
            Dim xFilter As dbPacket = Filter.Clone("")
            xFilter.Remove("All")
            xFilter.Remove("PeerType")
            Return Session.Matches(xRow, xFilter)
        End Function

        ' Page nPage (from 1) of |nMaxRows| rows sorted by the date in sField, oldest first for
        ' nMaxRows > 0, newest first for nMaxRows < 0 (0 = all rows); SUCCESS with Entities.
        Friend Shared Function Page(ByVal lRows As List(Of dbPacket), ByVal sField As String, ByVal nMaxRows As Integer, ByVal nPage As Integer) As dbResult
            lRows.Sort(Function(a, b) Session.Order(CStr(a.Value(sField)), CStr(b.Value(sField))))
            If nMaxRows < 0 Then lRows.Reverse()
            Dim nSize As Integer = Math.Abs(nMaxRows)
            If nSize = 0 Then nSize = Math.Max(1, lRows.Count)
            Dim xPacket As New dbPacket("Result")
            Dim xEntities As dbPacket = xPacket.SubPacket("Entities", True)
            For i As Integer = (Math.Max(1, nPage) - 1) * nSize To Math.Min(lRows.Count, Math.Max(1, nPage) * nSize) - 1
                xEntities.Append(lRows(i))
            Next
            Return New dbResult("SUCCESS", xPacket)
        End Function

        ' A message from user xFrom to sDest (a user, an extension's user or an outside number;
        ' Destination = the addressee's ShortName); a new thread is named after its first
        ' message. The addressee's extension gets MessageUpdate.
        Friend Function PostMessage(ByVal xFrom As dbPacket, ByVal sDest As String, ByVal sBody As String, ByVal sThread As String, ByRef sError As String) As dbPacket
            If xFrom Is Nothing Then sError = "No user to send from" : Return Nothing
            Dim xTo As dbPacket = FindBy("USER", "ShortName", sDest)
            If xTo Is Nothing Then xTo = UserOfDevice(FindBy("DEVICE", "ShortName", sDest))
            If xTo Is Nothing AndAlso Len(Dialable(sDest)) < 3 Then sError = "Unknown destination " & sDest : Return Nothing
            Dim xRow As New dbPacket("MESSAGE")
            xRow.Value("Id") = ""
            xRow.Value("ThreadMessageId") = sThread
            xRow.Value("Sent") = Now
            xRow.Value("CreateUser\Id") = xFrom.Id
            xRow.Value("CreateUser\ShortName") = xFrom.Value("ShortName")
            xRow.Value("CreateUser\Name") = xFrom.Value("Name")
            xRow.Value("Destination") = If(xTo Is Nothing, sDest, xTo.Value("ShortName"))
            xRow.Value("Body") = sBody
            xRow.Value("Unread") = "1"
            xRow = m_Session.AddRow("MESSAGE", xRow)
            If Len(sThread) = 0 Then
                Dim xValues As New dbPacket("Values")
                xValues.Value("ThreadMessageId") = xRow.Id
                m_Session.UpdateRow("MESSAGE", xRow.Id, xValues)
            End If
            If xTo IsNot Nothing Then
                Dim xDev As dbPacket = FindBy("DEVICE", "ShortName", xTo.Value("CurrentTel"))
                If xDev IsNot Nothing Then
                    Dim xMsg As dbPacket = xRow.Clone("")
                    xMsg.Value("Banner\Label") = "Message"
                    Queue(xDev.Id, "MessageUpdate", xMsg)
                End If
            End If
            Return xRow
        End Function

        ' ---- line state and events ----

        ' ONHOOK, OFFHOOK, RINGING or HELD from the extension's connections.
        Friend Function LineState(ByVal sDeviceId As String) As String
            Dim xMain As dbPacket = FindConn(sDeviceId, "*")
            If xMain Is Nothing Then Return "ONHOOK"
            Select Case Rank(xMain.Value("State"))
                Case 0 : Return "OFFHOOK"
                Case 1 : Return "RINGING"
                Case Else : Return "HELD"
            End Select
        End Function

        ' The event packet of a connection: the row with the actions its state allows.
        Friend Function Packet(ByVal xConn As dbPacket) As dbPacket
            Dim xPacket As dbPacket = xConn.Clone("Connection")
            Dim xActions As dbPacket = xPacket.SubPacket("Actions", True)
            Dim sId As String = "ConnectionId=" & xConn.Id
            Select Case UCase(xConn.Value("State"))
                Case "RINGING"
                    AddAction(xActions, "Answer", "Answer(" & sId & ")", "MakeCall16")
                    AddAction(xActions, "Reject", "Hangup(" & sId & ")", "Hangup16")
                Case "CONNECTED"
                    Dim xHeld As dbPacket = Conn(xConn.Value("HeldConnectionId"))
                    AddAction(xActions, "Hang up", "Hangup(" & sId & ")", "Hangup16")
                    If xHeld IsNot Nothing Then
                        Dim sBoth As String = sId & ",HeldConnectionId=" & xHeld.Id
                        AddAction(xActions, "Transfer", "Complete(" & sBoth & ")", "Transfer16")
                        AddAction(xActions, "Conference", "Conference(" & sBoth & ")", "Call16")
                        AddAction(xActions, "Cancel", "Cancel(" & sBoth & ")", "Hangup16")
                    Else
                        AddAction(xActions, "Hold", "Hold(" & sId & ")", "Call16")
                    End If
                    AddAction(xActions, "Digits", "SendDigits(" & sId & ")", "Dial16")
                Case "HELD", "HELDXFER"
                    AddAction(xActions, "Resume", "Unhold(" & sId & ")", "MakeCall16")
                    AddAction(xActions, "Hang up", "Hangup(" & sId & ")", "Hangup16")
                Case Else
                    AddAction(xActions, "Hang up", "Hangup(" & sId & ")", "Hangup16")
            End Select
            Return xPacket
        End Function

        Friend Shared Sub AddAction(ByVal xActions As dbPacket, ByVal sText As String, ByVal sAction As String, ByVal sPicture As String)
            Dim xAction As New dbPacket("Action")
            xAction.Value("Text") = sText
            xAction.Value("Action") = sAction
            xAction.Value("Picture") = sPicture
            xActions.Append(xAction)
        End Sub

        ' Ends a change (under Lock): queues the updates of the touched connections and brings the
        ' line state of the touched extensions into their DEVICE rows.
        Friend Sub Commit()
            For Each sId As String In m_TouchedConns
                Dim xConn As dbPacket = Conn(sId)
                If xConn IsNot Nothing Then Queue(xConn.Value("DeviceId"), "ConnectionUpdate", Packet(xConn))
            Next
            m_TouchedConns.Clear()
            For Each sDeviceId As String In m_TouchedDevs
                Dim xDev As dbPacket = m_Session.FindRow("DEVICE", sDeviceId)
                If xDev Is Nothing Then Continue For
                Dim xMain As dbPacket = FindConn(sDeviceId, "*")
                Dim xValues As New dbPacket("DEVICE")
                xValues.Value("State") = LineState(sDeviceId)
                If xMain Is Nothing Then
                    xValues.Value("DirectionState") = ""
                    xValues.Value("ContactState") = ""
                Else
                    xValues.Value("DirectionState") = If(xMain.HasValue("PeerConnectionId"), "N", UCase(Left(xMain.Value("Direction"), 1)))
                    xValues.Value("ContactState") = OtherContact(xMain).Value("DisplayName", xMain.Value("RemoteTel"))
                End If
                m_Session.UpdateRow("DEVICE", sDeviceId, xValues)
                Dim xUser As dbPacket = UserOfDevice(xDev)
                If xUser IsNot Nothing Then m_Session.UpdateRow("USER", xUser.Id, xValues)
                Dim xState As New dbPacket("Device")
                xState.Value("Id") = sDeviceId
                xState.Value("State") = xValues.Value("State")
                Queue(sDeviceId, "StateUpdate", xState)
            Next
            m_TouchedDevs.Clear()
        End Sub

        ' Raises the queued events on the devices of their extensions (outside Lock).
        Friend Sub Flush()
            Dim lEvents As List(Of KeyValuePair(Of String, dbPacket))
            Dim lDevices As List(Of Device)
            SyncLock Lock
                lEvents = m_Events
                m_Events = New List(Of KeyValuePair(Of String, dbPacket))
                lDevices = New List(Of Device)(m_Devices)
            End SyncLock
            For Each kv As KeyValuePair(Of String, dbPacket) In lEvents
                For Each oDevice As Device In lDevices
                    If SameText(oDevice.Id, kv.Key) Then oDevice.Raise(kv.Value.Clone(""))
                Next
            Next
        End Sub

    End Class

End Namespace
