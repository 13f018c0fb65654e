' Fills the settings form from the stored configuration and builds the per-device options panel on
' the CRM tab. LoadConfig reads m_Config under Machine, User and the device-mode prefix into the
' form's controls and grids, and fills cfgCrm with CRM and NETWORK device packets keyed by
' upper-cased id. SetApp uses the packet stored under the given id, or a new Configuration packet
' when there is none. It then loads a device component from a file in the application folder and
' stacks one ctlConfigPanel for each configuration control that component returns. Both methods
' log errors through DealError and carry on at the next statement.
Imports UCClient

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Public Sub SetApp(xApp As dbPacket, sId As String)

        On Error GoTo eh

        Dim objControl As Control
        Dim objCustom As Interfaces.IDevice
        Dim objPanel As ctlConfigPanel
        Dim objConfig As dbPacket
        Dim objWorking As dbPacket
        Dim intPos As Integer


        ' Get the app id
        If xApp Is Nothing Then Exit Sub
        ' Appending "" turns a Nothing value into an empty string, so a missing Filename and an
        ' empty one both end the method here.
        If Len(xApp.Value("Filename") & "") = 0 Then Exit Sub

        ' Get the device
        objCustom = Common.CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & xApp.Value("Filename"), xApp.Value("Name"))
        ' When the component cannot be created, the method returns before the CRM tab is cleared,
        ' so its previous panels stay in place.
        If objCustom Is Nothing Then Exit Sub

        ' Get existing config or create a new one
        If Not (cfgCrm.TryGetValue(sId, objWorking)) Then objWorking = New dbPacket("Configuration")

        ' Reset the controls on the CRM tab
        pnlCRMOptions.Controls.Clear()
        ' intPos starts at 0 and each panel is placed at the sum of the heights before it: panels
        ' 40 and 60 high land at 0 and 40, and a third would go at 100.
        pnlCRMOptions.Height = 0

        ' Pass the translation to the component
        objCustom.SetProperty("Translation", FenviLor.gTranslate)

        ' Each subpacket gives an Id, which is the property name used to fetch the control, and a
        ' Name, which becomes the caption after FenviLor.QT.
        objConfig = objCustom.GetProperty("ConfigurationControls")

        For Each objTag As dbPacket In objConfig.SubPackets

            ' Get the panel
            objPanel = New ctlConfigPanel
            objControl = Nothing

            ' Get the control from the device
            objControl = objCustom.GetProperty(objTag.Value("Id"))
            ' A tag with no control is skipped, and intPos does not move for it.
            If objControl Is Nothing Then Continue For

            ' Show them
            objPanel.Visible = True
            objControl.Visible = True

            objPanel.Parent = pnlCRMOptions
            objPanel.Location = New Point(0, intPos)
            objPanel.Width = pnlCRMOptions.Width

            Application.DoEvents()

            ' Every panel receives the same objWorking packet, and ShowAppointments is set to "1"
            ' even when a stored value says otherwise.
            objWorking.Value("ShowAppointments") = "1" ' Make sure appointments are displayed
            objPanel.SetConfigControl(FenviLor.QT(objTag.Value("Name")), objControl, objWorking)

            ' This hooks each panel's height changes to the CRM panel's resize handler, which the
            ' direct call below also runs once after every panel is added.
            AddHandler objPanel.Resize, AddressOf pnlCRMOptions_Resize
            intPos += objPanel.Height
        Next

        pnlCRMOptions_Resize(Nothing, Nothing)

        pnlCRMTest.Visible = True

        Exit Sub
eh:
        ' Resume Next continues after the failing statement, so one bad tag does not stop the
        ' remaining panels from loading.
        DealError(Err.Description & " @ frmConfig.SetApp")
        Resume Next

    End Sub

    Public Sub LoadConfig()

        Dim intRow As Integer
        Dim objAppSet As dbPacket
        Dim objAppEvt As dbPacket
        Dim objSocial As dbPacket
        Dim objCRM As dbPacket
        Dim objNET As dbPacket

        On Error GoTo eh

        ' The mode defaults to MACHINE and prefixes the device, mode and Devices paths read below.
        m_DevMode = m_Config.Value("Machine\DeviceMode", "MACHINE")
        setServer.Text = m_Config.Value("Machine\Server")

        ' Demo mode overrides the stored server with localhost and locks both server controls.
        If IsTrue(xCombinedSettings.Value("Demo")) Then
            setServer.Text = "localhost"
            setServer.Enabled = False
            setServerDetect.Enabled = False
        End If

        setDeviceAddress.Text = m_Config.Value(m_DevMode & "\Devices\MainDevice\Device")

        setUserName.Text = m_Config.Value("User\Username")
        setUserPassword.Text = m_Config.Value("User\Password")

        ' Any value other than NONE or SIMPLE, including an empty one, selects the first option.
        Select Case m_Config.Value("Machine\UserMode")
            Case "NONE" : setUserMode3.Checked = True
            Case "SIMPLE" : setUserMode2.Checked = True
            Case Else : setUserMode1.Checked = True
        End Select

        Select Case m_DevMode
            Case "USER" : setDeviceMode2.Checked = True
            Case Else : setDeviceMode1.Checked = True
        End Select

        ' An unset AutoStart reads as "1", so the box starts checked.
        setSysStartup.Checked = IsTrue(m_Config.Value("User\AutoStart", "1"))

        ' Set the drop downs
        SetComboId(cmbLanguage, m_Config.Value("User\Language"))
        ' The first item's id is the fallback, and the Count check keeps Items(0) from failing on
        ' an empty list.
        If cmbMode.Items.Count > 0 Then SetComboId(cmbMode, m_Config.Value(m_DevMode & "\Mode", cmbMode.Items(0).id))
        SetComboId(cmbBranding, m_Config.Value("User\Interface\Branding", "*"))
        SetComboId(setRingingAction, m_Config.Value("User\Interface\RingingAction", "*"))
        SetComboId(setAnswerAction, m_Config.Value("User\Interface\AnswerAction", "*"))
        SetComboId(setOutboundAction, m_Config.Value("User\Interface\OutboundAction", "*"))

        setPreviewCall.Checked = IsTrue(m_Config.Value("User\Interface\Preview", "1"))
        setPreviewMsg.Checked = IsTrue(m_Config.Value("User\Interface\PreviewMessage", "1"))
        setRingingSound.Text = m_Config.Value("User\Interface\RingingSound")
        setWaitingSound.Text = m_Config.Value("User\Interface\WaitingSound")
        setMessageSound.Text = m_Config.Value("User\Interface\MessageSound")
        setSoundMute.Checked = IsTrue(m_Config.Value("User\Interface\SoundMute"))

        ' Set the dialing
        setDialClipboard.Checked = IsTrue(m_Config.Value("User\Dialing\ClipboardOn"))
        setDialWebLink.Checked = IsTrue(m_Config.Value("User\Dialing\InternetOn"))
        setDialApp.Checked = IsTrue(m_Config.Value("User\Dialing\ApplicationOn"))
        setDialTapi.Checked = IsTrue(m_Config.Value("User\Dialing\TapiOn"))

        ' Set the dialing textboxes
        grdDialing.Rows.Clear()
        ' Each subpacket becomes one grid row whose first cell holds the blank image, and the
        ' returned index tells SetDialRow which row to fill.
        For Each objAppSet In m_Config.SubPacket("User\Dialing\ApplicationTextboxes").SubPackets
            intRow = grdDialing.Rows.Add(My.Resources.Blank1)
            SetDialRow(intRow, objAppSet)
        Next
        setDialValidMin.Text = m_Config.Value("User\Dialing\ValidMin")
        setDialValidMax.Text = m_Config.Value("User\Dialing\ValidMax")
        setDialValidStart.Text = m_Config.Value("User\Dialing\ValidStart")

        ' Set the recording
        setRecEnable.Checked = IsTrue(m_Config.Value("User\Recording\UI"))
        setRecMute.Checked = IsTrue(m_Config.Value("User\Recording\Mute"))
        setRecResumeDelay.Text = m_Config.Value("User\Recording\ResumeDelay")

        ' Set the applications
        grdRecording.Rows.Clear()
        For Each objAppSet In m_Config.SubPacket("User\Recording\Applications").SubPackets
            intRow = grdRecording.Rows.Add(My.Resources.Blank1)
            SetRecRow(intRow, objAppSet)
        Next

        ' Set the events
        grdEvents.Rows.Clear()
        For Each objAppEvt In m_Config.SubPacket("User\Events\Applications").SubPackets
            intRow = grdEvents.Rows.Add(My.Resources.Blank1)
            SetEventRow(intRow, objAppEvt)
        Next

        ' Messaging
        For Each objSocial In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets("Social")
            intRow = grdSocial.Rows.Add(My.Resources.Blank1)
            SetSocRow(intRow, objSocial)
        Next

        ' Add the crm configurations
        If Not (m_secCrm Is Nothing) Then
            ' The keys are upper-cased ids, matching the text after "CRM:" in the section ids
            ' added below.
            cfgCrm.Clear()
            For Each objCRM In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets("CRM")
                m_secCrm.Add("CRM:" & UCase(objCRM.Id), objCRM.Value("Name", objCRM.Id), False)
                cfgCrm.Add(UCase(objCRM.Id), objCRM)
            Next
            ' The entry with an empty id after the prefix acts as the add-new item.
            m_secCrm.Add("CRM:", "(Add new)", False)
        End If

        ' Add the networks
        If Not (m_secNet Is Nothing) Then
            For Each objNET In m_Config.SubPacket(m_DevMode & "\Devices").SubPackets("NETWORK")
                m_secNet.Add("NETWORK:" & UCase(objNET.Id), objNET.Value("Name", objNET.Id), False)
                ' Network packets go into the same cfgCrm dictionary, so SetApp finds them by id
                ' just like CRM entries.
                cfgCrm.Add(UCase(objNET.Id), objNET)
            Next
            m_secNet.Add("NETWORK:", "(Add new)", False)
        End If

        ' Set the logging
        logEnabled.Checked = IsTrue(m_Config.Value("Machine\Logging\Enabled"))

        Exit Sub
eh:
        ' The error is logged and loading resumes, so later settings are still filled after a bad
        ' key.
        DealError(Err.Description & " @ frmConfig.LoadConfig")
        Resume Next

    End Sub

End Class
