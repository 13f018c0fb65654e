' Stands in for the telephony device of the outside UCClient library: Device is the signed-in
' user's extension on the stand-in phone switch (DeviceSwitch.vb), with its calls, peers and
' messages, all kept in the server session's tables. Session.CommonDevice is a Device too
' ("UCCLIENT.COMMONDEVICE": the peers of the session; its call control acts on the user's line).
' As an address book (IDeviceContacts) the device is the server's company directory (COMPANY).

Namespace UCClient

    Public Class Device
        Implements Interfaces.IDeviceTelephony, Interfaces.IDevicePeers, Interfaces.IDeviceMessaging, Interfaces.IDeviceContacts

        Public Event DeviceEvent(ByVal Packet As dbPacket) Implements Interfaces.IDevice.DeviceEvent
        Public Event PendingEvent(ByVal Result As dbResult) Implements Interfaces.IDevicePeers.PendingEvent

        Private m_Session As Session
        Private m_Switch As DeviceSwitch
        Private m_DeviceId As String = ""
        Private m_Common As Boolean = False
        Private m_LastState As String = ""
        Private m_Log As New dbPacket("Log")
        Private m_Properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private m_Drop As DeviceDropFolder
        Friend Context As System.Threading.SynchronizationContext

        Public Sub New()
        End Sub

        Friend Shared Function CreateCommon(ByVal oSession As Session) As Device
            Dim oDevice As New Device()
            oDevice.m_Session = oSession
            oDevice.m_Switch = oSession.Switch
            oDevice.m_Common = True
            Return oDevice
        End Function

        ' xConfig: "Extension" (DEVICE ShortName; empty = the signed-in user's CurrentTel) and
        ' "DropFolder" (folder watched for outside events; empty = none).
        Public Function Initialize(ByVal xConfig As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Initialize
            If xConfig Is Nothing Then xConfig = New dbPacket("Config")
            m_Session = Session.Current
            If m_Session Is Nothing Then Return New dbResult("FAILURE", "NOTCONNECTED", "No server session")
            m_Switch = m_Session.Switch
            CaptureContext()
            Dim sExtension As String = xConfig.Value("Extension")
            If Len(sExtension) = 0 AndAlso m_Session.User IsNot Nothing Then sExtension = m_Session.User.Value("CurrentTel")
            Dim xDev As dbPacket
            SyncLock m_Switch.Lock
                xDev = m_Switch.FindBy("DEVICE", "ShortName", sExtension)
            End SyncLock
            If xDev Is Nothing Then
                Log("Extension '" & sExtension & "' not found")
                Return New dbResult("FAILURE", "NOTFOUND", "Extension '" & sExtension & "' not found")
            End If
            m_DeviceId = xDev.Id
            m_Switch.Attach(Me)
            If Len(xConfig.Value("DropFolder")) > 0 Then m_Drop = DeviceDropFolder.Watch(Me, xConfig.Value("DropFolder"))
            Log("Extension " & sExtension & " ready")
            Dim xReady As New dbPacket("Device")
            xReady.Value("Id") = m_DeviceId
            xReady.Value("Event") = "READY"
            Raise(xReady)
            Return New dbResult("SUCCESS", xDev.Clone(""))
        End Function

        Private Sub CaptureContext()
            If Context Is Nothing AndAlso TypeOf System.Threading.SynchronizationContext.Current Is System.Windows.Forms.WindowsFormsSynchronizationContext Then
                Context = System.Threading.SynchronizationContext.Current
            End If
        End Sub

        Friend ReadOnly Property Switch As DeviceSwitch
            Get
                Return m_Switch
            End Get
        End Property

        ' The DEVICE row id of the line this device controls ("" when there is none).
        Friend Function LineId() As String
            If Not m_Common Then Return m_DeviceId
            If m_Session Is Nothing OrElse m_Session.User Is Nothing Then Return ""
            Dim xDev As dbPacket = m_Switch.FindBy("DEVICE", "ShortName", m_Session.User.Value("CurrentTel"))
            Return If(xDev Is Nothing, "", xDev.Id)
        End Function

        ' The USER row of the line's user (the signed-in user for the common device).
        Friend Function LineUser() As dbPacket
            If m_Session Is Nothing Then Return Nothing
            Dim xUser As dbPacket = Nothing
            If Not m_Common Then xUser = m_Switch.UserOfDevice(m_Session.FindRow("DEVICE", m_DeviceId))
            If xUser Is Nothing AndAlso m_Session.User IsNot Nothing Then xUser = m_Session.FindRow("USER", m_Session.User.Id)
            Return xUser
        End Function

        Friend Sub Raise(ByVal xPacket As dbPacket)
            If UCase(xPacket.Value("Event")) = "STATEUPDATE" Then
                If xPacket.Value("State") = m_LastState Then Exit Sub
                m_LastState = xPacket.Value("State")
            End If
            Log(xPacket.Value("Event") & " " & xPacket.Value("State") & " " & xPacket.Id)
            RaiseEvent DeviceEvent(xPacket)
        End Sub

        Friend Sub Log(ByVal sText As String)
            SyncLock m_Log
                Dim xEntry As New dbPacket("Entry")
                xEntry.Value("Time") = Now
                xEntry.Value("Data") = sText
                m_Log.Append(xEntry)
                If m_Log.Count > 200 Then m_Log.Remove("#1")
            End SyncLock
        End Sub

        ' Runs one switch change on the line: fOp gets the line's DEVICE row and returns "" or
        ' an error text. The events go out after the switch is unlocked; a failure is also raised
        ' as PendingEvent.
        Friend Function Run(ByVal sWhat As String, ByVal fOp As Func(Of dbPacket, String), Optional ByVal bReport As Boolean = True) As dbResult
            If m_Switch Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED", "The device is not initialized")
            Dim sError As String
            SyncLock m_Switch.Lock
                Dim xDev As dbPacket = m_Session.FindRow("DEVICE", LineId())
                If xDev Is Nothing Then
                    sError = "No extension"
                Else
                    sError = fOp(xDev)
                End If
                m_Switch.Commit()
            End SyncLock
            m_Switch.Flush()
            Log(sWhat & If(Len(sError) > 0, ": " & sError, ""))
            If Len(sError) > 0 Then
                Dim xResult As New dbResult("FAILURE", "", sError)
                If bReport Then RaiseEvent PendingEvent(xResult)
                Return xResult
            End If
            Return New dbResult("SUCCESS")
        End Function

        Public ReadOnly Property Id As String Implements Interfaces.IDevice.Id
            Get
                Return If(m_Common, "UCCLIENT.COMMONDEVICE", m_DeviceId)
            End Get
        End Property

        Public ReadOnly Property State As String Implements Interfaces.IDevice.State
            Get
                CaptureContext()
                If m_Switch Is Nothing Then Return "MISSING"
                SyncLock m_Switch.Lock
                    If m_Session.FindRow("DEVICE", LineId()) Is Nothing Then Return "MISSING"
                    Return m_Switch.LineState(LineId())
                End SyncLock
            End Get
        End Property

        ' The line's DEVICE row (the user's row for the common device) with the current state.
        Private Function Data() As dbPacket
            Dim xData As dbPacket = Nothing
            SyncLock m_Switch.Lock
                Dim xRow As dbPacket = If(m_Common, LineUser(), m_Session.FindRow("DEVICE", m_DeviceId))
                If xRow IsNot Nothing Then xData = xRow.Clone("")
            End SyncLock
            If xData Is Nothing Then Return New dbPacket("Data")
            xData.Remove("Password")
            If Not m_Common Then xData.Value("State") = State
            Return xData
        End Function

        Public Function GetProperty(ByVal sName As String) As Object Implements Interfaces.IComponent.GetProperty
            CaptureContext()
            If m_Switch Is Nothing Then Return If(m_Properties.ContainsKey(sName), m_Properties(sName), Nothing)
            Select Case UCase(sName)
                Case "CAPABILITIES"
                    Dim xCaps As New dbPacket("Capabilities")
                    xCaps.Value("FirstParty") = If(m_Common, "0", "1")
                    For Each sCap As String In New String() {"UserState", "AgentState", "VM", "AbsenceText", "Departments", "Extensions", "Agent"}
                        xCaps.Value(sCap) = "1"
                    Next
                    xCaps.Value("Sms") = "0"
                    xCaps.Value("AgentLogin") = "AgentId,AcdGroup,Pin"
                    xCaps.Value("AgentLogout") = "AgentId,AcdGroup"
                    Return xCaps
                Case "DATA"
                    Return Data()
                Case "USERSTATE"
                    Return Data().Value("UserState")
                Case "CONNECTIONS"
                    Dim xConns As New dbPacket("Connections")
                    SyncLock m_Switch.Lock
                        For Each xConn As dbPacket In m_Switch.Connections(LineId())
                            xConns.Append(m_Switch.Packet(xConn))
                        Next
                    End SyncLock
                    Return xConns
                Case "SHORTNAME"
                    Return If(m_Common, "UCCLIENT.COMMONDEVICE", "DEVUC.DEVICE")
                Case "NAME"
                    If m_Common Then Return "Common device"
                    Return Data().Value("Name", "Extension " & Data().Value("ShortName"))
                Case "LOCATION"
                    Return Data().SubPacket("Location", True).Clone("Location")
                Case "LOG"
                    SyncLock m_Log
                        Return m_Log.Clone("")
                    End SyncLock
                Case "PEERTYPES"
                    Dim xTypes As New dbPacket("PeerTypes")
                    For Each sType As String In New String() {"EXTENSION=Extensions", "DEVICE=Devices", "USER=Users"}
                        Dim xType As New dbPacket("PeerType")
                        xType.Value("ShortName") = Split(sType, "=")(0)
                        xType.Value("Name") = Split(sType, "=")(1)
                        xTypes.Append(xType)
                    Next
                    Return xTypes
                Case "ID"
                    Return Id
            End Select
            Return If(m_Properties.ContainsKey(sName), m_Properties(sName), Nothing)
        End Function

        ' "UserState" and "AbsenceText" go to the line's DEVICE row and its user's USER row; any
        ' other value (Branding, Translation, ...) is kept for GetProperty.
        Public Sub SetProperty(ByVal sName As String, ByVal vValue As Object) Implements Interfaces.IComponent.SetProperty
            Select Case UCase(sName)
                Case "USERSTATE", "ABSENCETEXT"
                    Run("SetProperty " & sName & "=" & CStr(vValue),
                        Function(xDev)
                            Dim xValues As New dbPacket("Values")
                            xValues.Value(sName) = vValue
                            m_Session.UpdateRow("DEVICE", xDev.Id, xValues)
                            Dim xUser As dbPacket = LineUser()
                            If xUser IsNot Nothing Then m_Session.UpdateRow("USER", xUser.Id, xValues)
                            QueueAccount(xDev.Id)
                            Return ""
                        End Function)
                Case Else
                    m_Properties(sName) = vValue
            End Select
        End Sub

        Friend Sub QueueAccount(ByVal sDeviceId As String)
            Dim xData As dbPacket = m_Session.FindRow("DEVICE", sDeviceId).Clone("Account")
            Dim xUser As dbPacket = m_Switch.UserOfDevice(xData)
            If xUser IsNot Nothing AndAlso xUser.HasValue("UserState") Then xData.Value("UserState") = xUser.Value("UserState")
            m_Switch.Queue(sDeviceId, "AccountUpdate", xData)
        End Sub

        ' "Photo": the picture named by vData, a file or base-64 image data.
        Public Function GetPicture(ByVal sName As String, Optional ByVal vData As Object = Nothing) As Object Implements Interfaces.IDevice.GetPicture
            If UCase(sName) <> "PHOTO" OrElse Len(CStr(vData)) = 0 Then Return Nothing
            Try
                If System.IO.File.Exists(CStr(vData)) Then Return System.Drawing.Image.FromFile(CStr(vData))
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(Convert.FromBase64String(CStr(vData))))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ' The directory is the server's: nothing to read.
        Public Function Load() As dbResult Implements Interfaces.IDeviceContacts.Load
            Return New dbResult("SUCCESS")
        End Function

        ' The directory's contacts (COMPANY) that meet the filter's conditions, by DisplayName;
        ' MaxRows limits the count, Origin and the Country values do not select.
        Public Function Search(ByVal sEntityType As String, ByVal Filter As dbPacket) As dbResult Implements Interfaces.IDeviceContacts.Search
            If m_Session Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED")
            Dim xFilter As New dbFilter
            If Filter IsNot Nothing Then xFilter.XmlElement = Filter.Clone("Filter").XmlElement
            Dim sMaxRows As String = CStr(xFilter.Value("MaxRows"))
            For Each sName As String In New String() {"MaxRows", "Origin", "CountryCallingCode", "CountryCode", "LanguageCode"}
                xFilter.Remove(sName)
            Next
            Return m_Session.dbGet("COMPANY", xFilter, Nothing, New dbSorts("DisplayName"), New dbOptions("MaxRows=" & Val(sMaxRows)))
        End Function

        ' A window with a contact's details (named sName, titled with the contact's name).
        Public Shared Sub ShowContact(ByVal xContact As dbPacket, ByVal sName As String)
            Dim fContact As New System.Windows.Forms.Form
            fContact.Name = sName
            fContact.Text = CStr(xContact.Value("DisplayName", Trim(xContact.Value("FirstName") & " " & xContact.Value("LastName"))))
            fContact.ClientSize = New System.Drawing.Size(320, 200)
            fContact.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Dim txtDetails As New System.Windows.Forms.TextBox
            txtDetails.Multiline = True
            txtDetails.ReadOnly = True
            txtDetails.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            txtDetails.Dock = System.Windows.Forms.DockStyle.Fill
            txtDetails.Text = xContact.DebugOutput("")
            fContact.Controls.Add(txtDetails)
            fContact.Show()
        End Sub

        ' "CreateContact": a directory (COMPANY) entry for the contact packet xValues;
        ' "ShowContact": a window with the directory contact sId.
        Public Function DoAction(ByVal sAction As String, ByVal sId As String, Optional ByVal xValues As dbPacket = Nothing) As dbResult Implements Interfaces.IDeviceContacts.DoAction
            If m_Session Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED")
            Select Case UCase(sAction)
                Case "SHOWCONTACT"
                    Dim xContact As dbPacket = m_Session.FindRow("COMPANY", sId)
                    If xContact Is Nothing Then Return New dbResult("FAILURE", "NOTFOUND", "No contact " & sId)
                    ShowContact(xContact.Clone(""), "DeviceContact")
                    Log("Shown contact " & sId)
                    Return New dbResult("SUCCESS")
                Case "CREATECONTACT"
                    If xValues Is Nothing Then xValues = New dbPacket("Contact")
                    Dim xRow As New dbPacket("COMPANY")
                    xRow.Value("Id") = ""
                    xRow.Value("DisplayName") = xValues.Value("DisplayName", xValues.Value("Name", xValues.Value("Tel")))
                    xRow.Value("Telephone\Work") = xValues.Value("Tel")
                    xRow = m_Session.AddRow("COMPANY", xRow)
                    Log("Contact " & xRow.Id & " created")
                    Return New dbResult("SUCCESS", xRow.Clone(""))
            End Select
            Return New dbResult("FAILURE", "NOTSUPPORTED", "Unknown action " & sAction)
        End Function

        Public Function GetConnection(ByVal sConnectionId As String) As dbPacket
            If m_Switch Is Nothing Then Return Nothing
            SyncLock m_Switch.Lock
                Dim xConn As dbPacket = m_Switch.FindConn(LineId(), sConnectionId)
                If xConn Is Nothing Then Return Nothing
                Return m_Switch.Packet(xConn)
            End SyncLock
        End Function

        ' What can be done with a DEVICE or USER row: call it, and message its user.
        Public Function GetActions(ByVal Entity As dbPacket, ByVal sEntityType As String) As dbPacket
            Dim xActions As New dbPacket("Actions")
            If Entity Is Nothing Then Return xActions
            Dim sTel As String = Entity.Value("CurrentTel")
            Dim sUser As String = ""
            If UCase(sEntityType) = "DEVICE" Then
                sTel = Entity.Value("ShortName")
            Else
                sUser = Entity.Value("ShortName")
            End If
            If Len(sUser) = 0 AndAlso m_Switch IsNot Nothing Then
                SyncLock m_Switch.Lock
                    Dim xUser As dbPacket = m_Switch.FindBy("USER", "CurrentTel", sTel)
                    If xUser IsNot Nothing Then sUser = xUser.Value("ShortName")
                End SyncLock
            End If
            If Len(sTel) > 0 Then DeviceSwitch.AddAction(xActions, "Call " & sTel, "Dial(Destination=" & sTel & ")", "MakeCall16")
            If Len(sUser) > 0 Then DeviceSwitch.AddAction(xActions, "Send message", "Message(,Destination=" & sUser & ")", "Message16")
            Return xActions
        End Function

        ' ---- telephony ----

        Public Function MakeCall(ByVal sDestination As String) As dbResult Implements Interfaces.IDeviceTelephony.MakeCall
            Return Run("MakeCall " & sDestination,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = m_Switch.Originate(xDev, sDestination, "", sError)
                    If xConn IsNot Nothing Then m_Switch.HoldOthers(xConn)
                    Return sError
                End Function)
        End Function

        ' A connection of the line in one of sStates, or Nothing with sError set.
        Private Function Need(ByVal sId As String, ByVal sStates As String, ByRef sError As String) As dbPacket
            Dim xConn As dbPacket = m_Switch.FindConn(LineId(), sId, sStates)
            If xConn Is Nothing Then sError = "No " & LCase(Replace(If(Len(sStates) = 0, "", sStates), ",", " or ")) & " call" & If(Len(sId) > 0 AndAlso sId <> "*", " " & sId, "")
            Return xConn
        End Function

        Public Function Answer(ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.Answer
            Return Run("Answer " & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "RINGING", sError)
                    If xConn IsNot Nothing Then m_Switch.Answer(xConn)
                    Return sError
                End Function)
        End Function

        Public Function Hangup(ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.Hangup
            Return Run("Hangup " & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "", sError)
                    If xConn IsNot Nothing Then m_Switch.Clear(xConn, True)
                    Return sError
                End Function)
        End Function

        Public Function Hold(ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.Hold
            Return Run("Hold " & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "CONNECTED", sError)
                    If xConn IsNot Nothing Then m_Switch.Hold(xConn, "HELD")
                    Return sError
                End Function)
        End Function

        Public Function Unhold(ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.Unhold
            Return Run("Unhold " & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "HELD,HELDXFER", sError)
                    If xConn IsNot Nothing Then m_Switch.Unhold(xConn)
                    Return sError
                End Function)
        End Function

        ' Takes over the call ringing at extension (or user) sTel.
        Public Function Pickup(ByVal sTel As String) As dbResult Implements Interfaces.IDeviceTelephony.Pickup
            Return Run("Pickup " & sTel,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xOther As dbPacket = m_Switch.DeviceByTel(sTel)
                    Dim xRinging As dbPacket = Nothing
                    If xOther IsNot Nothing Then xRinging = m_Switch.FindConn(xOther.Id, "*", "RINGING")
                    If xRinging Is Nothing Then Return "Nothing rings at " & sTel
                    m_Switch.Redirect(xRinging, xDev.Value("ShortName"), True, sError, xDev)
                    Return sError
                End Function)
        End Function

        Public Function Deflect(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult Implements Interfaces.IDeviceTelephony.Deflect
            Return Run("Deflect " & sConnectionId & " to " & sDestination,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "RINGING", sError)
                    If xConn IsNot Nothing Then m_Switch.Redirect(xConn, sDestination, False, sError)
                    Return sError
                End Function)
        End Function

        ' Holds the call for transfer and calls sDestination (the consultation call).
        Public Function SetupTransfer(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult Implements Interfaces.IDeviceTelephony.SetupTransfer
            Return Run("SetupTransfer " & sConnectionId & " to " & sDestination,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "CONNECTED", sError)
                    If xConn Is Nothing Then Return sError
                    m_Switch.Hold(xConn, "HELDXFER")
                    If m_Switch.Originate(xDev, sDestination, xConn.Id, sError) Is Nothing Then m_Switch.Unhold(m_Switch.Conn(xConn.Id))
                    Return sError
                End Function)
        End Function

        Public Function TransferBlind(ByVal sConnectionId As String, ByVal sDestination As String) As dbResult Implements Interfaces.IDeviceTelephony.TransferBlind
            Return Run("TransferBlind " & sConnectionId & " to " & sDestination,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "CONNECTED,CONFERENCED,HELD", sError)
                    If xConn IsNot Nothing Then m_Switch.Redirect(xConn, sDestination, False, sError)
                    Return sError
                End Function)
        End Function

        ' The consultation call and the call it holds (its HeldConnectionId when sHeldId is empty).
        Private Function Pair(ByVal sHeldId As String, ByVal sId As String, ByRef xHeld As dbPacket, ByRef sError As String) As dbPacket
            Dim xActive As dbPacket = Need(sId, "CONNECTED,DIALING", sError)
            If xActive Is Nothing Then Return Nothing
            If Len(sHeldId) = 0 Then sHeldId = xActive.Value("HeldConnectionId")
            xHeld = Need(sHeldId, "HELD,HELDXFER", sError)
            If xHeld Is Nothing OrElse xHeld.Id = xActive.Id Then Return Nothing
            Return xActive
        End Function

        Public Function TransferComplete(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.TransferComplete
            Return Run("TransferComplete " & sHeldConnectionId & "," & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xHeld As dbPacket = Nothing
                    Dim xActive As dbPacket = Pair(sHeldConnectionId, sConnectionId, xHeld, sError)
                    If xActive IsNot Nothing Then m_Switch.Join(xHeld, xActive)
                    Return sError
                End Function)
        End Function

        Public Function TransferCancel(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.TransferCancel
            Return Run("TransferCancel " & sHeldConnectionId & "," & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xHeld As dbPacket = Nothing
                    Dim xActive As dbPacket = Pair(sHeldConnectionId, sConnectionId, xHeld, sError)
                    If xActive Is Nothing Then Return sError
                    m_Switch.Clear(xActive, True)
                    m_Switch.Unhold(m_Switch.Conn(xHeld.Id))
                    Return ""
                End Function)
        End Function

        Public Function ConferenceComplete(ByVal sHeldConnectionId As String, ByVal sConnectionId As String) As dbResult Implements Interfaces.IDeviceTelephony.ConferenceComplete
            Return Run("ConferenceComplete " & sHeldConnectionId & "," & sConnectionId,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xHeld As dbPacket = Nothing
                    Dim xActive As dbPacket = Pair(sHeldConnectionId, sConnectionId, xHeld, sError)
                    If xActive IsNot Nothing Then m_Switch.Conference(xHeld, xActive)
                    Return sError
                End Function)
        End Function

        ' The digits are sent on the call and kept in its Digits value.
        Public Function SendDTMF(ByVal sConnectionId As String, ByVal sDigits As String) As dbResult Implements Interfaces.IDeviceTelephony.SendDTMF
            Return Run("SendDTMF " & sConnectionId & " " & sDigits,
                Function(xDev)
                    Dim sError As String = ""
                    Dim xConn As dbPacket = Need(sConnectionId, "CONNECTED,CONFERENCED,DIALING", sError)
                    If xConn IsNot Nothing Then m_Switch.SetValue(xConn, "Digits", xConn.Value("Digits") & DeviceSwitch.Dialable(sDigits))
                    Return sError
                End Function)
        End Function

        ' "DND" with ON/OFF, "Forward" with a destination or OFF: the line's DndState/ForwardState,
        ' which the switch follows for calls to this extension.
        Public Function Feature(ByVal sFeature As String, ByVal sValue As String) As dbResult Implements Interfaces.IDeviceTelephony.Feature
            Return Run("Feature " & sFeature & "=" & sValue,
                Function(xDev)
                    Dim xValues As New dbPacket("Values")
                    Select Case UCase(sFeature)
                        Case "DND"
                            xValues.Value("DndState") = If(DeviceSwitch.IsOn(sValue), "ON", "OFF")
                        Case "FORWARD"
                            xValues.Value("ForwardState") = If(Len(Trim(sValue)) = 0 OrElse UCase(Trim(sValue)) = "OFF", "OFF", Trim(sValue))
                        Case Else
                            Return "Unknown feature " & sFeature
                    End Select
                    m_Session.UpdateRow("DEVICE", xDev.Id, xValues)
                    Dim xUser As dbPacket = m_Switch.UserOfDevice(xDev)
                    If xUser IsNot Nothing Then m_Session.UpdateRow("USER", xUser.Id, xValues)
                    QueueAccount(xDev.Id)
                    Return ""
                End Function)
        End Function

        ' The first connection in one of sStates (comma list; "*" = any), or "".
        Public Function GetConnectionId(ByVal sStates As String) As String Implements Interfaces.IDeviceTelephony.GetConnectionId
            If m_Switch Is Nothing Then Return ""
            SyncLock m_Switch.Lock
                Dim xConn As dbPacket = m_Switch.FindConn(LineId(), "*", If(sStates = "*", "", sStates))
                Return If(xConn Is Nothing, "", xConn.Id)
            End SyncLock
        End Function

        Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As dbResult Implements Interfaces.IDeviceTelephony.AgentLogin
            Return Agent("LOGGEDIN", sAgent, sGroup)
        End Function

        Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As dbResult Implements Interfaces.IDeviceTelephony.AgentLogout
            Return Agent("LOGGEDOUT", sAgent, sGroup)
        End Function

        Private Function Agent(ByVal sState As String, ByVal sAgent As String, ByVal sGroup As String) As dbResult
            Return Run("Agent " & sState & " " & sAgent & " " & sGroup,
                Function(xDev)
                    Dim xValues As New dbPacket("Values")
                    xValues.Value("AgentState") = sState
                    xValues.Value("AgentId") = sAgent
                    xValues.Value("AcdGroup") = sGroup
                    m_Session.UpdateRow("DEVICE", xDev.Id, xValues)
                    QueueAccount(xDev.Id)
                    Return ""
                End Function)
        End Function

        ' The line's finished calls (CONNECTIONHISTORY), newest first, nMaxRows per page.
        Public Function GetCalls(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, ByVal nPage As Integer) As dbResult Implements Interfaces.IDeviceTelephony.GetCalls
            If m_Switch Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED", "The device is not initialized")
            Dim lRows As New List(Of dbPacket)
            SyncLock m_Switch.Lock
                For Each xRow As dbPacket In m_Session.Rows("CONNECTIONHISTORY")
                    If DeviceSwitch.SameText(xRow.Value("DeviceId"), LineId()) AndAlso DeviceSwitch.Matches(xRow, Filter) Then lRows.Add(xRow.Clone(""))
                Next
            End SyncLock
            Return DeviceSwitch.Page(lRows, "Start", -Math.Abs(nMaxRows), nPage)
        End Function

        ' ---- peers ----

        ' Filter: PeerType (EXTENSION, DEVICE, USER or empty for all) and conditions on the peer
        ' values (Operator "Like" for a part of the text).
        Public Function GetPeers(ByVal Filter As dbPacket) As dbPacket Implements Interfaces.IDevicePeers.GetPeers
            If m_Switch Is Nothing Then Return New dbPacket("Peers")
            SyncLock m_Switch.Lock
                Return m_Switch.Peers(Filter)
            End SyncLock
        End Function

        ' ---- messaging ----

        ' The messages the line's user sent or received.
        Private Function Messages(ByVal Filter As dbPacket) As List(Of dbPacket)
            Dim lRows As New List(Of dbPacket)
            If m_Switch Is Nothing Then Return lRows
            SyncLock m_Switch.Lock
                Dim xUser As dbPacket = LineUser()
                If xUser Is Nothing Then Return lRows
                For Each xRow As dbPacket In m_Session.Rows("MESSAGE")
                    Dim bMine As Boolean = DeviceSwitch.SameText(xRow.Value("CreateUser\Id"), xUser.Id)
                    If Not bMine AndAlso Not DeviceSwitch.SameText(xRow.Value("Destination"), xUser.Value("ShortName")) Then Continue For
                    If Not DeviceSwitch.Matches(xRow, Filter) Then Continue For
                    Dim xMsg As dbPacket = xRow.Clone("")
                    If bMine Then xMsg.Value("Unread") = "0"
                    lRows.Add(xMsg)
                Next
            End SyncLock
            Return lRows
        End Function

        ' Messages in order sent (nMaxRows > 0) or newest first (nMaxRows < 0), pages of |nMaxRows|.
        Public Function GetMessages(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, Optional ByVal nPage As Integer = 1) As dbResult Implements Interfaces.IDeviceMessaging.GetMessages
            If m_Switch Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED", "The device is not initialized")
            Return DeviceSwitch.Page(Messages(Filter), "Sent", nMaxRows, nPage)
        End Function

        ' One message per thread (its first with nMaxRows > 0, its last with nMaxRows < 0), newest
        ' threads first, pages of |nMaxRows|.
        Public Function GetThreads(ByVal Filter As dbFilter, ByVal nMaxRows As Integer, ByVal nPage As Integer) As dbResult Implements Interfaces.IDeviceMessaging.GetThreads
            If m_Switch Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED", "The device is not initialized")
            Dim dThreads As New Dictionary(Of String, dbPacket)(StringComparer.OrdinalIgnoreCase)
            For Each xMsg As dbPacket In Messages(Filter)
                Dim sThread As String = xMsg.Value("ThreadMessageId", xMsg.Id)
                Dim xHave As dbPacket = Nothing
                If dThreads.TryGetValue(sThread, xHave) Then
                    Dim nCompare As Integer = Session.Order(CStr(xMsg.Value("Sent")), CStr(xHave.Value("Sent")))
                    If (nMaxRows < 0 AndAlso nCompare < 0) OrElse (nMaxRows >= 0 AndAlso nCompare >= 0) Then Continue For
                End If
                dThreads(sThread) = xMsg
            Next
            Return DeviceSwitch.Page(New List(Of dbPacket)(dThreads.Values), "Sent", -Math.Abs(nMaxRows), nPage)
        End Function

        ' xMessage: Text (or Body) and ThreadMessageId (a new thread when empty).
        ' The sender's own line is told of its send and of SetRead as MessageRemove, not
        ' MessageUpdate: both reload MessageHistory, but Chat draws every MessageUpdate of its
        ' thread as a new bubble (it draws its own sends itself) and TrayMenu previews it.
        Public Function SendMessage(ByVal sDestination As String, ByVal xMessage As dbPacket) As dbResult Implements Interfaces.IDeviceMessaging.SendMessage
            Dim xRow As dbPacket = Nothing
            Dim xResult As dbResult = Run("SendMessage to " & sDestination,
                Function(xDev)
                    Dim sError As String = ""
                    xRow = m_Switch.PostMessage(LineUser(), sDestination, xMessage.Value("Text", xMessage.Value("Body")), xMessage.Value("ThreadMessageId"), sError)
                    If xRow IsNot Nothing Then m_Switch.Queue(xDev.Id, "MessageRemove", xRow.Clone(""))
                    Return sError
                End Function)
            If xResult.Success Then xResult.Packet = xRow.Clone("")
            Return xResult
        End Function

        ' sEntityType "Message" (by Id) or "Thread" (by ThreadMessageId); only messages received.
        Public Function SetRead(ByVal sEntityType As String, ByVal sId As String, ByVal bRead As Boolean) As dbResult Implements Interfaces.IDeviceMessaging.SetRead
            If m_Switch Is Nothing Then Return New dbResult("FAILURE", "NOTINITIALIZED", "The device is not initialized")
            Dim sField As String = If(UCase(sEntityType) = "THREAD", "ThreadMessageId", "Id")
            Dim xUser As dbPacket = LineUser()
            SyncLock m_Switch.Lock
                For Each xMsg As dbPacket In Messages(New dbFilter(sField, sId))
                    If xUser Is Nothing OrElse Not DeviceSwitch.SameText(xMsg.Value("Destination"), xUser.Value("ShortName")) Then Continue For
                    Dim xValues As New dbPacket("Values")
                    xValues.Value("Unread") = If(bRead, "0", "1")
                    If xMsg.Value("Unread") = xValues.Value("Unread") Then Continue For
                    m_Session.UpdateRow("MESSAGE", xMsg.Id, xValues)
                    xMsg.Value("Unread") = xValues.Value("Unread")
                    m_Switch.Queue(LineId(), "MessageRemove", xMsg)
                Next
            End SyncLock
            m_Switch.Flush()
            Return New dbResult("SUCCESS")
        End Function

        ' sEntityType "THREAD" (all its messages) or "MESSAGE"; raises MessageRemove for each.
        Public Function Delete(ByVal sEntityType As String, ByVal sId As String) As dbResult Implements Interfaces.IDeviceMessaging.Delete
            Dim sField As String = If(UCase(sEntityType) = "THREAD", "ThreadMessageId", "Id")
            Return Run("Delete " & sEntityType & " " & sId,
                Function(xDev)
                    Dim lMessages As List(Of dbPacket) = Messages(New dbFilter(sField, sId))
                    If lMessages.Count = 0 Then Return "No " & LCase(sEntityType) & " " & sId
                    For Each xMsg As dbPacket In lMessages
                        m_Session.RemoveRow("MESSAGE", xMsg.Id)
                        m_Switch.Queue(xDev.Id, "MessageRemove", xMsg)
                    Next
                    Return ""
                End Function)
        End Function

        ' User (a USER ShortName), Extension (a DEVICE ShortName), External (a telephone number).
        Public Function ValidateDestination(ByVal sName As String, ByVal bFlag As Boolean) As ValidationResult Implements Interfaces.IDeviceMessaging.ValidateDestination
            If m_Switch Is Nothing OrElse Len(Trim(sName)) = 0 Then Return ValidationResult.Invalid
            SyncLock m_Switch.Lock
                If m_Switch.FindBy("USER", "ShortName", sName) IsNot Nothing Then Return ValidationResult.User
                If m_Switch.FindBy("DEVICE", "ShortName", sName) IsNot Nothing Then Return ValidationResult.Extension
            End SyncLock
            Dim bLetters As Boolean = False
            For Each c As Char In sName
                If Char.IsLetter(c) Then bLetters = True
            Next
            If Not bLetters AndAlso Len(DeviceSwitch.Dialable(sName)) >= 3 Then Return ValidationResult.External
            Return ValidationResult.Invalid
        End Function

    End Class

End Namespace
