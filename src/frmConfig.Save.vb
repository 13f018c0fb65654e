' Gathers the configuration form's control values into the m_Config packet tree when Save is
' pressed, and drives the development tab's test search. btnSave_Click writes general settings
' under the User branch and the chosen device-mode branch (USER or MACHINE). It then strips and
' re-adds the CRM and Social integrations under that branch's Devices packet, and corrects the
' stored Mode when branding text shows that an integration needs another license. After that it
' saves the User branch to the user profile if it changed, stores m_Result and closes unless
' m_Apply is set. The Get...Boxes helpers turn each grid's row Tag packets into numbered
' sub-packets. GetCrmConfig builds the packet that the test search uses to create and cache a test
' device in devTest, keyed by sTest.
Imports UCClient
Imports UCClient.UCDatabase
Imports UCClient.Forms.Common
Imports System.Security.Permissions
Imports System.Reflection
Imports System.ComponentModel

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

#Region "Fields"

    'Save settings
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Any runtime error is passed to DealError and Resume Next carries on with the following
        ' statement, so one failing setting does not stop the rest of the save.
        On Error GoTo ErrorHandler

        Dim lIndex As Integer
        Dim lShortName As String
        ' The User branch XML is captured before any change so that the end of the save can
        ' compare it with the result; only a difference leads to a profile write.
        Dim lUserXml As String = m_Config.SubPacket("User", False).OuterXml

        Dim lLicense As String
        Dim lMode As String
        Dim lApp As dbPacket
        Dim lDevices As dbPacket
        Dim lValues As dbPacket
        Dim lName As String
        Dim lRow As DataGridViewRow
        Dim lSocialName As String
        Dim lProfile As dbValues

        ' Select Case True takes the first checked option. The device list is kept in one branch
        ' only: USER mode drops Machine\Devices, and any other choice means MACHINE mode and drops
        ' User\Devices.
        Select Case True
            Case setDeviceMode2.Checked
                m_DevMode = "USER"
                m_Config.SubPacket("Machine\Devices", False).RemoveFromParent()
            Case Else
                m_DevMode = "MACHINE"
                m_Config.SubPacket("User\Devices", False).RemoveFromParent()
        End Select

        ' The mode itself is always stored under Machine. lDevices refers to the Devices packet of
        ' the chosen branch, which the integration loops below empty and refill.
        m_Config.Value("Machine\DeviceMode", Nothing) = m_DevMode
        lDevices = m_Config.SubPacket(m_DevMode & "\Devices", True)

        If m_CurrPanel = "CRM" Then
            SetCrmConfig()
        End If

        m_Config.Value("Machine\Server", Nothing) = setServer.Text

        ' The device type is compared without regard to case. For DEVUC the main device fields
        ' come straight from the form's text boxes; any other type goes to the Else branch.
        If UCase(m_DevType) = "DEVUC" Then
            m_Config.Value(m_DevMode & "\Devices\MainDevice\ShortName", Nothing) = "devUC.Device"
            m_Config.Value(m_DevMode & "\Devices\MainDevice\Device", Nothing) = setDeviceAddress.Text
            m_Config.Value("User\Username", Nothing) = setUserName.Text
            m_Config.Value("User\Password", Nothing) = setUserPassword.Text

            ' The first checked option wins: setUserMode3 gives NONE, setUserMode2 gives SIMPLE,
            ' and anything else gives NT.
            Select Case True
                Case setUserMode3.Checked
                    m_Config.Value("Machine\UserMode", Nothing) = "NONE"
                Case setUserMode2.Checked
                    m_Config.Value("Machine\UserMode", Nothing) = "SIMPLE"
                Case Else
                    m_Config.Value("Machine\UserMode", Nothing) = "NT"
            End Select
        Else
            ' The device control's own values get a ShortName of m_DevType & ".Device", and a
            ' clone of them is written as the MainDevice packet.
            lValues = m_DevControl.GetValues
            lValues.Value("ShortName", Nothing) = m_DevType & ".Device"
            m_Config.SubPacket(m_DevMode & "\Devices\MainDevice", True) = lValues.Clone("")
        End If

        ' An Id is generated only when none is stored, so a device keeps the same Id across saves.
        If Len(m_Config.Value(m_DevMode & "\Devices\MainDevice\Id", Nothing)) = 0 Then
            m_Config.Value(m_DevMode & "\Devices\MainDevice\Id", Nothing) = GetGuid(False)
        End If

        ' No selection (-1) and the first entry (0) both store an empty language; any other entry
        ' stores the selected item's Id.
        If cmbLanguage.SelectedIndex <= 0 Then
            m_Config.Value("User\Language", Nothing) = ""
        Else
            m_Config.Value("User\Language", Nothing) = cmbLanguage.SelectedItem.Id
        End If

        ' SelectedIndex + 2 picks the value: -1 -> "", 0 -> "BRANDED", 1 -> "AERO", 2 -> "NONE"; an
        ' index above 2 makes Choose return Nothing.
        m_Config.Value("User\Interface\Branding", Nothing) = Choose(cmbBranding.SelectedIndex + 2, "", "BRANDED", "AERO", "NONE")

        ' Mode is written only when the mode list has entries. The same count check later gates
        ' every license check, so with an empty list no Mode correction happens.
        If cmbMode.Items.Count > 0 Then
            m_Config.Value(m_DevMode & "\Mode", Nothing) = CType(cmbMode.SelectedItem, dbPacket).Id
        End If

        ' Check boxes are stored as the strings "1" and "0".
        m_Config.Value("User\AutoStart", Nothing) = IIf(setSysStartup.Checked, "1", "0")
        m_Config.Value("User\Interface\RingingAction", Nothing) = GetComboId(setRingingAction)
        m_Config.Value("User\Interface\AnswerAction", Nothing) = GetComboId(setAnswerAction)
        m_Config.Value("User\Interface\OutboundAction", Nothing) = GetComboId(setOutboundAction)
        m_Config.Value("User\Interface\Preview", Nothing) = IIf(setPreviewCall.Checked, "1", "0")
        m_Config.Value("User\Interface\PreviewMessage", Nothing) = IIf(setPreviewMsg.Checked, "1", "0")
        m_Config.Value("User\Interface\RingingSound", Nothing) = setRingingSound.Text
        m_Config.Value("User\Interface\WaitingSound", Nothing) = setWaitingSound.Text
        m_Config.Value("User\Interface\MessageSound", Nothing) = setMessageSound.Text
        m_Config.Value("User\Interface\SoundMute", Nothing) = IIf(setSoundMute.Checked, "1", "0")

        m_Config.Value("User\Dialing\ClipboardOn", Nothing) = IIf(setDialClipboard.Checked, "1", "0")
        m_Config.Value("User\Dialing\InternetOn", Nothing) = IIf(setDialWebLink.Checked, "1", "0")
        ' InternetOn and InternetLinkOn are both taken from setDialWebLink, so the two keys are
        ' saved with the same value.
        m_Config.Value("User\Dialing\InternetLinkOn", Nothing) = IIf(setDialWebLink.Checked, "1", "0")
        m_Config.Value("User\Dialing\ApplicationOn", Nothing) = IIf(setDialApp.Checked, "1", "0")
        m_Config.Value("User\Dialing\TapiOn", Nothing) = IIf(setDialTapi.Checked, "1", "0")
        ' The dialing, event and recording application lists are rebuilt from the rows of their
        ' grids on every save.
        m_Config.SubPacket("User\Dialing\ApplicationTextboxes", True) = GetDialingBoxes()
        m_Config.SubPacket("User\Events\Applications", True) = GetEventBoxes()
        m_Config.Value("User\Dialing\ValidMin", Nothing) = setDialValidMin.Text
        m_Config.Value("User\Dialing\ValidMax", Nothing) = setDialValidMax.Text
        m_Config.Value("User\Dialing\ValidStart", Nothing) = setDialValidStart.Text

        m_Config.Value("User\Recording\UI", Nothing) = IIf(setRecEnable.Checked, "1", "0")
        m_Config.Value("User\Recording\Mute", Nothing) = IIf(setRecMute.Checked, "1", "0")
        m_Config.Value("User\Recording\ResumeDelay", Nothing) = setRecResumeDelay.Text
        m_Config.SubPacket("User\Recording\Applications", True) = GetRecordingBoxes()

        m_Config.Value("Machine\Logging\Enabled", Nothing) = IIf(logEnabled.Checked, "1", "0")

        'remove existing integrations
        For lIndex = 1 To 50
            ' Each pass removes one CRM packet if there is one, otherwise one Social packet, and
            ' the loop exits once neither remains. For example, 3 CRM and 2 Social packets take 5
            ' passes and the loop ends on the 6th. At most 50 packets are removed in total.
            If lDevices.HasSubPacket("CRM") Then
                lDevices.Remove("CRM")
            ElseIf lDevices.HasSubPacket("Social") Then
                lDevices.Remove("Social")
            Else
                Exit For
            End If
        Next

        ' lMode is read once here, so the checks in both loops compare against the mode that was
        ' set before them. A Mode written inside a loop is not seen by later checks, and the last
        ' write wins.
        lMode = m_Config.Value(m_DevMode & "\Mode", Nothing)

        'add CRM integrations and check licenses
        For Each lApp In cfgCrm.Values
            ' Each configured CRM packet is renamed to CRM and appended under the Devices packet
            ' of the chosen branch.
            lApp.Rename("CRM")
            lDevices.Append(lApp)

            If cmbMode.Items.Count > 0 Then
                lLicense = "CRM"
                ' The part after the first dot of ShortName is taken; appending "." makes sure a
                ' dot is always found. For "devX.Device", InStr returns 5 and Mid from 6 gives
                ' "Device". A name with no dot, such as "abc", gives InStr 4, so Mid from 5 gives
                ' "".
                lShortName = Mid(lApp.Value("ShortName", Nothing), InStr(lApp.Value("ShortName", Nothing) & ".", ".") + 1)

                ' The license defaults to CRM. For the Outlook device it becomes OUTLOOK if the
                ' CLIENTLICENSES branding text contains OUTLOOK, ignoring case. The loop below can
                ' still override it with the first listed license whose "<name>-CRM" text contains
                ' lShortName.
                If UCase(lApp.Value("ShortName", Nothing)) = "DEVOUTLOOK.DEVICE" Then
                    If InStr(libBranding.GetBrandingText("CLIENTLICENSES", ""), "OUTLOOK", CompareMethod.Text) > 0 Then
                        lLicense = "OUTLOOK"
                    End If
                End If

                For Each lName In libBranding.GetBrandingText("CLIENTLICENSES", "").Split(","c)
                    If InStr(libBranding.GetBrandingText(lName & "-CRM", ""), lShortName, CompareMethod.Text) > 0 Then
                        lLicense = lName
                        Exit For
                    End If
                Next

                ' When a plain CRM license is needed and the mode is not CRM, the user is warned
                ' and Mode becomes CRM. Otherwise Mode is switched to the needed license when that
                ' license differs from the mode and the mode's "<mode>-CRM" branding text does not
                ' list it. A mode of CRM is never changed. Each warning balloon shows for 5000 ms.
                If (lLicense = "CRM") And Not (lMode = "CRM") Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM"), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = "CRM"
                ElseIf Not (lLicense = lMode) And Not (lMode = "CRM") And InStr(libBranding.GetBrandingText(lMode & "-CRM", ""), lLicense, CompareMethod.Text) = 0 Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & lLicense, lLicense), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = lLicense
                End If
            End If
        Next

        'add social integrations and check licenses
        For Each lRow In grdSocial.Rows
            ' Each Social grid row's Tag packet is renamed to Social and appended to Devices.
            lApp = Nothing
            lApp = lRow.Tag
            lApp.Rename("Social")
            lDevices.Append(lApp)

            If cmbMode.Items.Count > 0 Then
                ' Social integrations default to the OUTLOOK license rather than CRM, so the CRM
                ' branch below fires only if a license named CRM matches in the loop.
                lLicense = "OUTLOOK"
                lShortName = Mid(lApp.Value("ShortName", Nothing), InStr(lApp.Value("ShortName", Nothing) & ".", ".") + 1)

                For Each lSocialName In libBranding.GetBrandingText("CLIENTLICENSES", "").Split(","c)
                    If InStr(libBranding.GetBrandingText(lSocialName & "-CRM", ""), lShortName, CompareMethod.Text) > 0 Then
                        lLicense = lSocialName
                        Exit For
                    End If
                Next

                If (lLicense = "CRM") And Not (lMode = "CRM") Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM"), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = "CRM"
                ElseIf Not (lLicense = lMode) And Not (lMode = "CRM") And InStr(libBranding.GetBrandingText(lMode & "-CRM", ""), lLicense, CompareMethod.Text) = 0 Then
                    gTrayMenu.TrayIcon.ShowBalloonTip(5000, gAppDisplayName, QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & lLicense, lLicense), ""), ToolTipIcon.Warning)
                    m_Config.Value(m_DevMode & "\Mode", Nothing) = lLicense
                End If
            End If
        Next

        'store changed user settings in the user profile
        If Not (lUserXml = m_Config.SubPacket("User", False).OuterXml) And Not (gSession.User Is Nothing) Then
            lProfile = New dbValues
            lProfile.Value("Name", Nothing) = "User profile: " & gSession.User.Value("Name", Nothing)
            lProfile.Append(m_Config.SubPacket("User", False).Clone("Settings"))
            gSession.dbSet("USERPROFILE", New dbFilter("UserId=" & gSession.User.Id), lProfile, New dbOptions("CanCreate"), "IGNORE")
        End If

        ' The result hands the whole config back as SUCCESS. The form stays open when m_Apply is
        ' set.
        m_Result = New dbResult("SUCCESS", m_Config)

        If Not m_Apply Then
            Close()
        End If

        ' The early exit keeps the normal path out of the error handler.
        Exit Sub

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.btnSave_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds an ApplicationTextboxes packet with one sub-packet per grid row, named Textbox1,
    ''' Textbox2 and so on in row order from each row's Tag. An empty grid gives an empty packet.
    ''' </summary>
    Public Function GetDialingBoxes() As dbPacket
        On Error GoTo ErrorHandler

        Dim lIndex As Integer
        Dim lApp As dbPacket
        Dim lRow As DataGridViewRow

        GetDialingBoxes = New dbPacket("ApplicationTextboxes")

        lIndex = 1

        For Each lRow In grdDialing.Rows
            lApp = Nothing
            lApp = lRow.Tag

            GetDialingBoxes.SubPacket("Textbox" & CStr(lIndex), False) = lApp

            lIndex += 1
        Next lRow

        Exit Function

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.GetDialingBoxes")
        Resume Next
    End Function

    ''' <summary>
    ''' Does the same for the recording grid, naming the row packets Application1, Application2 and
    ''' so on.
    ''' </summary>
    Public Function GetRecordingBoxes() As dbPacket
        On Error GoTo ErrorHandler

        Dim lIndex As Integer
        Dim lApp As dbPacket
        Dim lRow As DataGridViewRow

        GetRecordingBoxes = New dbPacket("Applications")

        lIndex = 1

        For Each lRow In grdRecording.Rows
            lApp = Nothing
            lApp = lRow.Tag

            GetRecordingBoxes.SubPacket("Application" & CStr(lIndex), False) = lApp

            lIndex += 1
        Next lRow

        Exit Function

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.GetRecordingBoxes")
        Resume Next
    End Function

    ''' <summary>
    ''' Does the same for the events grid, naming the row packets Event1, Event2 and so on.
    ''' </summary>
    Public Function GetEventBoxes() As dbPacket
        On Error GoTo ErrorHandler

        Dim lIndex As Integer
        Dim lApp As dbPacket
        Dim lRow As DataGridViewRow

        GetEventBoxes = New dbPacket("Applications")

        lIndex = 1

        For Each lRow In grdEvents.Rows
            lApp = Nothing
            lApp = lRow.Tag

            GetEventBoxes.SubPacket("Event" & CStr(lIndex), False) = lApp

            lIndex += 1
        Next lRow

        Exit Function

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.GetEventBoxes")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns Nothing when no application type is selected. Otherwise it merges the option packets
    ''' of every CRM option panel into one Configuration packet and adds the selected type's Name,
    ''' Filename and the entered name.
    ''' </summary>
    Public Function GetCrmConfig()
        On Error GoTo ErrorHandler

        Dim lForm As Control
        Dim lApp As Control
        Dim lPacket As New dbPacket("Configuration")
        Dim lData As dbPacket
        Dim lOption As dbPacket

        If setAppType.SelectedItem Is Nothing Then Return Nothing

        For Each lForm In pnlCRMOptions.Controls
            ' The last child control of each panel is treated as the option editor, and GetValues
            ' is called on it late-bound through CObj.
            lApp = lForm.Controls(lForm.Controls.Count - 1)

            lData = Nothing
            lData = CObj(lApp).GetValues

            For Each lOption In lData.SubPackets
                lPacket.Append(lOption)
            Next

        Next

        lPacket.Value("ShortName", Nothing) = setAppType.SelectedItem("Name")
        lPacket.Value("Filename", Nothing) = setAppType.SelectedItem("Filename")
        lPacket.Value("Name", Nothing) = setAppName.Text

        Return lPacket

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.GetCrmConfig")
        Resume Next
    End Function

    'Close form
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        On Error GoTo ErrorHandler

        Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.btnCancel_Click")
        Resume Next
    End Sub

#End Region

#Region "Development Tab"

    'Test data field - textbox
    Private Sub setAppTestTel_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppTestTel.TextChanged

        On Error GoTo ErrorHandler

        ' Search is enabled only while a telephone number has been typed.
        setAppTestSearch.Enabled = (Len(setAppTestTel.Text) > 0)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.setAppTestTel_TextChanged")
        Resume Next
    End Sub

    'Develop - search button
    Private Sub setAppTestSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppTestSearch.Click
        On Error GoTo ErrorHandler

        Dim lResult As New dbResult("SUCCESS")
        Dim lSelected As dbPacket
        Dim lConfig As dbPacket

        lSelected = setAppType.SelectedItem
        lConfig = GetCrmConfig()
        ' Blocking is forced to "1" on the test copy only; the saved configuration is not
        ' affected.
        lConfig.Value("Blocking", Nothing) = "1"
        'set the default config wizard to blocking

        If devTest Is Nothing Or sTest <> lSelected.Value("Name", Nothing) & ":" & lConfig.DebugOutput("") Then
            ' sTest joins the type name with the configuration's debug output. A new test device
            ' is created and started only when none exists or this key has changed; otherwise the
            ' loaded device is reused for further searches.
            sTest = lSelected.Value("Name", Nothing) & ":" & lConfig.DebugOutput("")
            ' The device class is loaded by name from the selected file in the application's
            ' folder.
            devTest = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & lSelected.Value("Filename", Nothing), lSelected.Value("Name", Nothing))

            setAppTestSearch.Enabled = False

            ' If the object could not be created, the button is re-enabled and the click ends.
            If devTest Is Nothing Then setAppTestSearch.Enabled = True : Exit Sub
            ' Load runs only after a successful Initialize.
            lResult = devTest.Initialize(lConfig)

            setAppTestResult.Text = QT("Loading", False, "", "") & "..."
            If lResult.Success Then lResult = devTest.Load()
        End If

        'search for contact
        If lResult.Success Then
            ' The search filter carries the trimmed telephone number plus the country, calling and
            ' language codes from the main device's Location property.
            Dim lFilter As New dbFilter("Telephone", Trim(setAppTestTel.Text()))
            Dim lPacket As dbPacket
            lPacket = gDevice.GetProperty("Location")
            lFilter.Value("CountryCallingCode", Nothing) = lPacket.Value("Country\Code", Nothing)
            lFilter.Value("CountryCode", Nothing) = lPacket.Value("Country\CountryCode", Nothing)
            lFilter.Value("LanguageCode", Nothing) = lPacket.Value("Country\LanguageCode", Nothing)
            lResult = devTest.Search("CONTACT", lFilter)
        Else
            ' Clearing devTest after a failure makes the next click create the device again, even
            ' if sTest is unchanged.
            devTest = Nothing
        End If

        setAppTestShow.Enabled = lResult.Success

        If lResult.Success Then
            setAppTestResult.Text = lResult.FirstEntity.DebugOutput("")
            ' The first contact's XML is kept in the Tag so the Show button can read back its Id.
            setAppTestResult.Tag = lResult.FirstEntity.OuterXml
        Else
            setAppTestResult.Text = lResult.ErrorText
            setAppTestResult.Tag = ""
        End If
        setAppTestSearch.Enabled = True
        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.setAppTestSearch_Click")
        Resume Next
    End Sub

    'Develop - show button
    Private Sub setAppTestShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppTestShow.Click
        On Error GoTo ErrorHandler

        Dim lResult As dbResult
        Dim lPacket As dbPacket
        ' The stored XML is parsed back into a packet, and ShowContact is called with that
        ' contact's Id.
        lPacket = StringToPacket(setAppTestResult.Tag)

        ' Without a loaded test device there is nothing to show, so the button is disabled.
        If devTest Is Nothing Then
            setAppTestShow.Enabled = False
            Exit Sub
        End If
        lResult = devTest.DoAction("ShowContact", lPacket.Value("Id", Nothing))

        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.setAppTestShow_Click")
        Resume Next
    End Sub

#End Region

#Region "Application Tab"

    'Check dial buttons
    Private Sub grdDialing_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdDialing.SelectionChanged
        On Error GoTo ErrorHandler

        ' Delete, Edit and Export are enabled together, only while a row is selected.
        setDialAppDelete.Enabled = (grdDialing.SelectedRows.Count > 0)
        setDialAppEdit.Enabled = setDialAppDelete.Enabled
        setDialAppExport.Enabled = setDialAppDelete.Enabled

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.grdDialing_SelectionChanged")
        Resume Next
    End Sub

    'Events tab - Trap double clicks on the grid view and treat as edit events
    Private Sub grdEvents_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEvents.DoubleClick
        On Error GoTo ErrorHandler

        ' A double-click acts as Edit, but only when the Edit button is enabled; setEventEdit is
        ' passed as the sender.
        If setEventEdit.Enabled = True Then
            setEvent_Click(setEventEdit, Nothing)
        End If

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.grdEvents_DoubleClick")
        Resume Next
    End Sub


    'Events tab - Change enabled state of buttons to delete, edit, and export
    Private Sub grdEvents_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEvents.SelectionChanged
        On Error GoTo ErrorHandler

        setEventDelete.Enabled = (grdEvents.SelectedRows.Count > 0)
        setEventEdit.Enabled = setEventDelete.Enabled
        setEventExport.Enabled = setEventDelete.Enabled

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.grdEvents_SelectionChanged")
        Resume Next
    End Sub

    'Deal with delete, export and enabled state
    Private Sub grdRecording_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdRecording.SelectionChanged
        On Error GoTo ErrorHandler

        setRecDelete.Enabled = (grdRecording.SelectedRows.Count > 0)
        setRecEdit.Enabled = setRecDelete.Enabled
        setRecExport.Enabled = setRecDelete.Enabled

        Exit Sub

ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.grdRecording_SelectionChanged")
        Resume Next
    End Sub

#End Region

#Region "Social Tab"

    'Treat double clicks on grid view a edit  action
    Private Sub grdSocial_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdSocial.CellDoubleClick
        On Error GoTo ErrorHandler

        ' A cell double-click calls the shared social handler with setSocEdit as the sender,
        ' without checking whether that button is enabled.
        setSoc_Click(setSocEdit, Nothing)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmConfig.grdSocial_CellDoubleClick")
        Resume Next
    End Sub


#End Region

End Class
