' Stands in for the device interfaces of the outside UCClient library (namespace UCClient.Interfaces):
' the contracts that the phone-switch device (Device), the common peers device and contact add-ins
' implement, written from the way the program calls them.

Namespace UCClient

    ''' <summary>Result of IDeviceMessaging.ValidateDestination; callers test it with "> 0".</summary>
    Public Enum ValidationResult
        Invalid = 0
        User = 1
        Extension = 2
        External = 3
    End Enum

End Namespace

Namespace UCClient.Interfaces

    Public Interface IComponent
        Function GetProperty(ByVal sName As String) As Object
        Sub SetProperty(ByVal sName As String, ByVal vValue As Object)
    End Interface

    Public Interface IDevice
        Inherits IComponent
        Event DeviceEvent(ByVal Packet As dbPacket)
        ReadOnly Property State As String
        ReadOnly Property Id As String
        Function GetPicture(ByVal sName As String, Optional ByVal vData As Object = Nothing) As Object
    End Interface

    Public Interface IDeviceTelephony
        Inherits IDevice
        Function MakeCall(ByVal sDestination As String) As dbResult
        Function Answer(ByVal sConnectionId As String) As dbResult
        Function Hangup(ByVal sConnectionId As String) As dbResult
        Function Hold(ByVal sConnectionId As String) As dbResult
        Function Unhold(ByVal sConnectionId As String) As dbResult
        Function Pickup(ByVal sTel As String) As dbResult
        Function Deflect(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult
        Function SetupTransfer(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult
        Function TransferBlind(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult
        Function TransferComplete(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult
        Function TransferCancel(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult
        Function ConferenceComplete(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult
        Function SendDTMF(ByVal sConnectionId As String, ByVal sDigits As String) As dbResult
        Function Feature(ByVal sFeature As String, ByVal sValue As String) As dbResult
        Function GetConnectionId(ByVal sStates As String) As String
        Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult
        Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult
        Function GetCalls(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, ByVal nPage As Integer) As dbResult
    End Interface

    Public Interface IDeviceMessaging
        Inherits IDevice
        Function GetThreads(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, ByVal nPage As Integer) As dbResult
        Function GetMessages(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, Optional ByVal nPage As Integer = 1) As dbResult
        Function SendMessage(ByVal sDestination As String, ByVal xMessage As dbPacket) As dbResult
        Function SetRead(ByVal sEntityType As String, ByVal sId As String, ByVal bRead As Boolean) As dbResult
        Function Delete(ByVal sEntityType As String, ByVal sId As String) As dbResult
        Function ValidateDestination(ByVal sName As String, ByVal bFlag As Boolean) As ValidationResult
    End Interface

    Public Interface IDeviceContacts
        Inherits IDevice
        Function Initialize(ByVal xConfig As dbPacket) As dbResult
        Function Load() As dbResult
        Function Search(ByVal sEntityType As String, ByVal Filter As dbPacket) As dbResult
        Function DoAction(ByVal sAction As String, ByVal sId As String, Optional ByVal xValues As dbPacket = Nothing) As dbResult
    End Interface

    Public Interface IDevicePeers
        Inherits IDevice
        Event PendingEvent(ByVal Result As dbResult)
        Function GetPeers(ByVal Filter As dbPacket) As dbPacket
    End Interface

    Public Interface IBranding
        Function GetImage(ByVal sName As String, ByVal vDefault As Object) As Object
        Function GetInteger(ByVal sName As String, ByVal iDefault As Integer) As Integer
        Function GetColor(ByVal sName As String, ByVal cDefault As System.Drawing.Color) As System.Drawing.Color
        Function GetText(ByVal sName As String, ByVal sDefault As String) As String
    End Interface

End Namespace
