' Stands in for the peers and the device registry of the outside UCClient library: Peer (one
' extension or user of the server session, followed live), Peers (the peers of a type that appear
' later), AccountManagement (the loaded devices) and Plugins.

Namespace UCClient

    ''' <summary>A DEVICE or USER row seen as a peer (see DeviceSwitch.PeerPacket); with bMonitor
    ''' it follows the row and raises Updated and Removed.</summary>
    Public Class Peer
        Inherits dbPacket

        Public Event Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
        Public Event Removed(ByVal sEntityId As String)

        Private m_Switch As DeviceSwitch
        Private m_Table As String = ""
        Private m_RowId As String = ""
        Private m_PeerId As String
        Private m_Entities As New List(Of Entity)

        Public Sub New(ByVal sId As String, ByVal bMonitor As Boolean)
            Me.New(Nothing, sId, bMonitor)
        End Sub

        ' The peer is looked up in the session of the given device, else the current session.
        Public Sub New(ByVal Device As Interfaces.IDevicePeers, ByVal sId As String, ByVal bMonitor As Boolean)
            MyBase.New("Peer")
            m_PeerId = sId
            If TypeOf Device Is Device AndAlso CType(Device, Device).Switch IsNot Nothing Then
                m_Switch = CType(Device, Device).Switch
            ElseIf Session.Current IsNot Nothing Then
                m_Switch = Session.Current.Switch
            End If
            Dim xRow As dbPacket = Nothing
            If m_Switch IsNot Nothing AndAlso Len(sId) > 0 Then
                SyncLock m_Switch.Lock
                    xRow = m_Switch.PeerRow(sId, m_Table)
                End SyncLock
            End If
            If xRow Is Nothing Then
                XmlElement = Nothing
                Exit Sub
            End If
            m_RowId = xRow.Id
            Refresh()
            If Not bMonitor Then Exit Sub
            Watch(m_Table, m_RowId)
            If m_Table = "USER" Then
                Dim xDev As dbPacket
                SyncLock m_Switch.Lock
                    xDev = m_Switch.FindBy("DEVICE", "ShortName", xRow.Value("CurrentTel"))
                End SyncLock
                If xDev IsNot Nothing Then Watch("DEVICE", xDev.Id)
            End If
        End Sub

        Private Sub Watch(ByVal sTable As String, ByVal sRowId As String)
            Dim oEntity As Entity = m_Switch.Session.dbGetEntity(sTable, New dbFilter("Id", sRowId), Nothing, True)
            If oEntity Is Nothing Then Exit Sub
            AddHandler oEntity.Updated, AddressOf Entity_Updated
            AddHandler oEntity.Removed, AddressOf Entity_Removed
            m_Entities.Add(oEntity)
        End Sub

        ' Brings the row's current values into the peer (values the caller added stay).
        Private Function Refresh() As Boolean
            Dim xFresh As dbPacket
            SyncLock m_Switch.Lock
                Dim xRow As dbPacket = m_Switch.Session.FindRow(m_Table, m_RowId)
                If xRow Is Nothing Then Return False
                xFresh = m_Switch.PeerPacket(m_Table, xRow)
            End SyncLock
            SyncLock Me
                For Each xSub As dbPacket In xFresh.SubPackets
                    SubPacket(xSub.Name, True) = xSub
                Next
                Attribute("Type") = xFresh.Attribute("Type")
            End SyncLock
            Return True
        End Function

        Private Sub Entity_Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
            If Refresh() Then RaiseEvent Updated(Id, Me, sChanges)
        End Sub

        Private Sub Entity_Removed(ByVal sEntityId As String)
            If SameRow(sEntityId) OrElse m_Table = "DEVICE" Then
                RaiseEvent Removed(If(Valid, Id, m_PeerId))
            Else
                Entity_Updated(sEntityId, Nothing, "*")
            End If
        End Sub

        Private Function SameRow(ByVal sEntityId As String) As Boolean
            Return DeviceSwitch.SameText(sEntityId, m_RowId)
        End Function

        ' A 16x16 dot in the colour of the peer's state (green free, red busy or ringing, yellow
        ' held, grey otherwise).
        Public ReadOnly Property Picture As System.Drawing.Image
            Get
                Dim cColour As System.Drawing.Color
                Select Case UCase(CStr(Value("State")))
                    Case "ONHOOK", "AVAILABLE", "ONLINE", "IDLE" : cColour = System.Drawing.Color.LimeGreen
                    Case "OFFHOOK", "RINGING", "BUSY" : cColour = System.Drawing.Color.Red
                    Case "HELD" : cColour = System.Drawing.Color.Gold
                    Case Else : cColour = System.Drawing.Color.Gray
                End Select
                Dim oBitmap As New System.Drawing.Bitmap(16, 16)
                Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(oBitmap)
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
                    Using oBrush As New System.Drawing.SolidBrush(cColour)
                        g.FillEllipse(oBrush, 2, 2, 12, 12)
                    End Using
                End Using
                Return oBitmap
            End Get
        End Property

    End Class

    ''' <summary>The peers of one type (as the device's GetPeers gives them) that appear after it
    ''' is made: each is raised as Added (a live Peer) and then followed (Updated, Removed).</summary>
    Public Class Peers
        Public Event Added(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket)
        Public Event Updated(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket, ByVal sChanges As String)
        Public Event Removed(ByVal sEntityId As String)

        Private m_Device As Interfaces.IDevicePeers
        Private m_PeerType As String
        Private m_Known As New Dictionary(Of String, Peer)(StringComparer.OrdinalIgnoreCase)
        Private m_Rows As New List(Of Entities)

        Public Sub New(ByVal Device As Interfaces.IDevicePeers, ByVal sPeerType As String)
            m_Device = Device
            m_PeerType = sPeerType
            For Each xPeer As dbPacket In Device.GetPeers(New dbFilter("PeerType", sPeerType)).SubPackets
                m_Known(xPeer.Id) = Nothing
            Next
            Dim oSession As Session = If(TypeOf Device Is Device AndAlso CType(Device, Device).Switch IsNot Nothing, CType(Device, Device).Switch.Session, Session.Current)
            For Each sTable As String In New String() {"DEVICE", "USER"}
                Dim oRows As Entities = oSession.dbGetEntities(sTable, New dbFilter, New dbFields("Id"), True)
                AddHandler oRows.Added, AddressOf Row_Added
                m_Rows.Add(oRows)
            Next
        End Sub

        ' A row was added: the peers of the type not seen before.
        Private Sub Row_Added(ByVal sEntityId As String, ByVal xRow As dbPacket)
            Dim lNew As New List(Of Peer)
            SyncLock m_Known
                For Each xPeer As dbPacket In m_Device.GetPeers(New dbFilter("PeerType", m_PeerType)).SubPackets
                    If m_Known.ContainsKey(xPeer.Id) Then Continue For
                    Dim oPeer As New Peer(m_Device, xPeer.Id, True)
                    m_Known(xPeer.Id) = oPeer
                    AddHandler oPeer.Updated, Sub(sId, Packet, sChanges) RaiseEvent Updated(sId, Packet, sChanges)
                    AddHandler oPeer.Removed, Sub(sId) RaiseEvent Removed(sId)
                    lNew.Add(oPeer)
                Next
            End SyncLock
            For Each oPeer As Peer In lNew
                RaiseEvent Added(oPeer.Id, oPeer)
            Next
        End Sub

        Public Sub Dispose()
            For Each oRows As Entities In m_Rows
                RemoveHandler oRows.Added, AddressOf Row_Added
                oRows.Dispose()
            Next
            m_Rows.Clear()
        End Sub
    End Class

    ''' <summary>The registry of loaded devices, enumerable by the interface they implement.</summary>
    Public Class AccountManagement
        Implements IEnumerable(Of Interfaces.IDevice)

        Private Shared s_Devices As New List(Of Interfaces.IDevice)
        Private m_Interface As String

        Public Shared Sub Register(ByVal oDevice As Interfaces.IDevice)
            SyncLock s_Devices
                If Not s_Devices.Contains(oDevice) Then s_Devices.Add(oDevice)
            End SyncLock
        End Sub

        Public Sub New(ByVal sInterfaceName As String)
            m_Interface = sInterfaceName
        End Sub

        Private Function Matching() As List(Of Interfaces.IDevice)
            Dim lResult As New List(Of Interfaces.IDevice)
            SyncLock s_Devices
                For Each oDevice As Interfaces.IDevice In s_Devices
                    If Len(m_Interface) = 0 OrElse oDevice.GetType().GetInterface(m_Interface, True) IsNot Nothing Then
                        lResult.Add(oDevice)
                    End If
                Next
            End SyncLock
            Return lResult
        End Function

        ' "#" is the company directory's device id (its contacts' DeviceId): the UC device holds it.
        Public Function GetDevice(ByVal sDeviceId As String) As Interfaces.IDevice
            For Each oDevice As Interfaces.IDevice In Matching()
                If String.Equals(oDevice.Id, sDeviceId, StringComparison.OrdinalIgnoreCase) OrElse (sDeviceId = "#" AndAlso TypeOf oDevice Is Device) Then Return oDevice
            Next
            Return Nothing
        End Function

        Default Public ReadOnly Property Item(ByVal sName As String) As Interfaces.IDevice
            Get
                For Each oDevice As Interfaces.IDevice In Matching()
                    If String.Equals(oDevice.Id, sName, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(CStr(oDevice.GetProperty("ShortName")), sName, StringComparison.OrdinalIgnoreCase) Then Return oDevice
                Next
                Return Nothing
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Interfaces.IDevice) Implements IEnumerable(Of Interfaces.IDevice).GetEnumerator
            Return Matching().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return Matching().GetEnumerator()
        End Function
    End Class

    ''' <summary>Holds the shared account manager (all registered devices).</summary>
    Public Class Plugins
        Public Shared ReadOnly AccountManagement As New UCClient.AccountManagement("")
    End Class

End Namespace
