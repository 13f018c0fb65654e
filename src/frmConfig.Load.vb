' Prepares the configuration form on load, switches between its settings pages, and saves the CRM
' integration page being edited. The Load handler does its translation and list filling only once,
' guarded by m_Translated. On every load it builds the navigation sections from a branding string,
' embeds a device-specific configuration control, calls LoadConfig, and starts RenderSettingsCrm.
' ItemClick receives a page key such as "CRM:id", hides every panel, and calls SetCrmConfig when
' leaving the CRM page before it shows and fills the chosen panel. SetCrmConfig checks the
' selected license mode against the integration type, then writes the entry into cfgCrm and into
' the navigation section.
Imports UCClient
Imports System.Threading
Imports System.Collections.ObjectModel

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When a statement fails, the error goes to DealError with the method name and execution
    ''' resumes at the next statement, so the remaining steps of the load still run.
    ''' </summary>
    Private Sub frmConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On Error GoTo Err_
        ' The three action combos are never cleared, so without this guard a second load would add
        ' their items again.
        If Not m_Translated Then
            Translate(Me)
            ' The caption comes from m_Caption first, then from the application display name plus
            ' the translated "Configuration"; otherwise the designer text stays.
            If Len(m_Caption) > 0 Then
                Me.Text = m_Caption
            ElseIf Len(gAppDisplayName) > 0 Then
                Me.Text = gAppDisplayName & " - " + QT("Configuration", False, "", "")
            End If
            Column1.HeaderText = QT("Application", False, "", "") & "/" & QT("Domain", False, "", "")
            Column8.HeaderText = QT("Form", False, "", "") & "/" & QT("Page", False, "", "")
            DataGridViewTextBoxColumn14.HeaderText = QT("Application", False, "", "") & "/" & QT("Domain", False, "", "")
            DataGridViewTextBoxColumn15.HeaderText = QT("Form", False, "", "") & "/" & QT("Page", False, "", "")

            m_Translated = True
            ' Each action's Id is its English label with the spaces removed, e.g. "Show phone
            ' window" gives "Showphonewindow", while the translated Name is what the list shows.
            ' The same packet instance goes into all three combos.
            Dim sRingActions As String = "No action,Show phone window,Show contact"
            For Each s As String In sRingActions.Split(",")
                Dim pk As New dbPacket
                pk.Value("Name", Nothing) = QT(s, False, "", "")
                pk.Value("Id", Nothing) = Replace(s, " ", "")
                pk.ToStringName = "Name"
                setRingingAction.Items.Add(pk)
                setAnswerAction.Items.Add(pk)
                setOutboundAction.Items.Add(pk)
            Next

            ' An empty license list from branding hides the mode selector; the default is
            ' "Client,CRM".
            Dim sModes As String = libBranding.GetBrandingText("ClientLicenses", "Client,CRM")
            If Len(sModes) = 0 Then
                lMode.Visible = False
                cmbMode.Visible = False
            Else
                lMode.Visible = True
                cmbMode.Visible = True
                cmbMode.Items.Clear()
                For Each s As String In sModes.Split(",")
                    Dim pk As New dbPacket("Item")
                    pk.Value("Id", Nothing) = s
                    pk.ToStringName = "Name"
                    ' Id keeps the raw license key, and only the display name comes from
                    ' "License-<key>" branding, falling back to the key. "CLIENT" is shown as
                    ' "Standard" before translation.
                    s = libBranding.GetBrandingText("License-" & s, s)
                    If UCase(s) = "CLIENT" Then
                        s = "Standard"
                    End If
                    pk.Value("Name", Nothing) = QT(s, False, "", "")
                    cmbMode.Items.Add(pk)
                Next
            End If

            cmbLanguage.Items.Clear()
            ' The first language entry has an empty Id, which stands for auto detection.
            Dim lpk As New dbPacket("Language", "Id=,Name=" & QT("(Auto detect)", False, "", ""))
            lpk.ToStringName = "Name"
            cmbLanguage.Items.Add(lpk)

            For Each f As String In My.Computer.FileSystem.GetFiles(My.Application.Info.DirectoryPath, FileIO.SearchOption.SearchTopLevelOnly, "*.dct")
                f = FileEnd(f)
                ' Dropping the last four characters removes the ".dct" extension, so the remaining
                ' name becomes the language Id.
                f = Microsoft.VisualBasic.Left(f, Len(f) - 4)
                lpk = New dbPacket("Language", "Id=" & f & ",Name=" & UCDatabase.GetText("Language", f))
                lpk.ToStringName = "Name"
                cmbLanguage.Items.Add(lpk)
            Next f

            cmbBranding.Items.Clear()
            lpk = New dbPacket("Branding", "Id=BRANDED,Name=" & QT("(Default skin)", False, "", ""))
            lpk.ToStringName = "Name"
            cmbBranding.Items.Add(lpk)
            lpk = New dbPacket("Branding", "Id=AERO,Name=" & QT("Windows Aero", False, "", ""))
            lpk.ToStringName = "Name"
            cmbBranding.Items.Add(lpk)
            lpk = New dbPacket("Branding", "Id=NONE,Name=" & QT("No skin", False, "", ""))
            lpk.ToStringName = "Name"
            cmbBranding.Items.Add(lpk)
        End If

        ' Everything from here runs on every load, not only the first.
        SplitContainer1.Panel1.BackColor = libBranding.GetBrandingColor("ConfigMainBackgroundColor", SplitContainer1.Panel1.BackColor)
        PagePanel.Visible = False

        Dim pic As Image = libBranding.GetBrandingImage("AboutLogo")
        If pic IsNot Nothing Then
            AboutLogo.Image = pic
            ' Right-aligns the logo inside Panel5 with a 10 px margin.
            AboutLogo.Left = Panel5.Width - AboutLogo.Width - 10
        End If

        ' The header labels are reparented onto picM so that they draw over the header picture;
        ' the icon label sits 32 px from its right edge.
        lblPagePic.Parent = picM
        lblPageText.Parent = picM
        lblPagePic.Location = New Point(picM.Right - 32, 7)
        lblPageText.Location = New Point(6, 6)

        PagePanel.BringToFront()

        ' Groups are separated by ";". In each group the first item is the heading and the rest
        ' are page names. "$Integration" marks a group whose pages are not listed here. The
        ' "CRMCONFIG" branding text can replace the whole string.
        Dim sSections As String = "General,Telephony,Interface,Dialing,Events" & ";" & "Integration,$Integration" & ";" & "About,Versions,Log"
        sSections = libBranding.GetBrandingText("CRMCONFIG", sSections)
        ' With "-beta" on the command line, "...,Events;" becomes "...,Events,Recording;" unless
        ' Recording already appears, and then ",Recording;" becomes ",Recording,Social
        ' Networking;". Both replacements match only when the page ends its group.
        If InStr(Command(), "-beta", vbTextCompare) <> 0 Then
            If InStr(sSections, "Recording", vbTextCompare) = 0 Then
                sSections = Replace(sSections, ",Events;", ",Events,Recording;", , , vbTextCompare)
            End If
            sSections = Replace(sSections, ",Recording;", ",Recording,Social Networking;", , , vbTextCompare)
        End If

        NavPanel.Controls.Clear()
        For Each sGroup As String In sSections.Split(";")
            If Len(sGroup) = 0 Then Continue For
            ' The group is split at its first comma: "About,Versions,Log" gives the heading
            ' "About" and the pages "Versions,Log". The appended comma makes a group without pages
            ' give an empty page string.
            Dim sPage As String = Mid(sGroup, InStr(sGroup & ",", ",") + 1)
            sGroup = Mid(sGroup, 1, InStr(sGroup & ",", ",") - 1)

            Dim itm As New ctlSection
            itm.Dock = DockStyle.Top
            itm.RightToLeft = Windows.Forms.RightToLeft.Inherit
            itm.BackColor = NavPanel.BackColor
            itm.Text = QT(sGroup, False, "", "")
            itm.Pic.Image = GetPicture(sGroup & "24")

            ' The "$Integration" and "$Networks" sections get no pages here; they are kept in
            ' m_secCrm and m_secNet. The page "Telephony1" is shown with the text "Telephony".
            If sPage = "$Integration" Then
                m_secCrm = itm
                itm.PictureName = "Integration24"
            ElseIf sPage = "$Networks" Then
                m_secNet = itm
                itm.PictureName = "Network24"
            Else
                For Each spage1 As String In sPage.Split(",")
                    itm.Add(spage1, IIf(spage1 = "Telephony1", "Telephony", spage1), False)
                Next spage1
            End If
            NavPanel.Controls.Add(itm)
            ' Docking is laid out in reverse z-order, so bringing each new section to the front
            ' stacks the sections top-down in string order.
            itm.BringToFront()
        Next sGroup

        ' Opens the first navigation item's page, using its Tag as the page key.
        ItemClick(ctlItem.FirstItem.Tag, ctlItem.FirstItem)
        PagePanel.Visible = True

        setDialTapi.Text = QT("&TAPI dialing", True, "", "") + " " + QT("(requires restart)", False, "", "")

        ' "DEVUC" uses the built-in panel. Any other type loads "<type>.dll" and creates
        ' "<type>.device", whose own configuration control fills pnldevOther.
        If UCase(m_DevType) = "DEVUC" Then
            pnlDevUC.Visible = True
            pnldevOther.Visible = False
        Else
            ' Device settings live under "<DeviceMode>\Devices\MainDevice", where DeviceMode
            ' defaults to "MACHINE".
            Dim pc As dbPacket = m_Config.SubPacket(m_Config.Value("Machine\DeviceMode", "MACHINE") & "\Devices\MainDevice", True)

            pnlDevUC.Visible = False
            pnldevOther.Visible = True

            If InStr(Command(), "-devicesource", vbTextCompare) <> 0 Then
                ' Mid from position 4 drops the first three characters of the device type to form
                ' the folder name.
                Dim asmname As String = "c:\source.net\suite\devices\" & Mid(m_DevType, 4) & "\bin\" & m_DevType & ".dll"
                m_Device = CreateNetObjectFrom(asmname, m_DevType & ".device")
            Else
                m_Device = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & m_DevType & ".dll", m_DevType & ".device")
            End If

            If m_Device IsNot Nothing Then
                m_Device.SetProperty("Branding", libBranding.Branding)
                m_DevControl = m_Device.GetProperty("ConfigurationControl")
                ' The device object itself is stored in the packet under "ShortName" before
                ' SetValues hands the packet to the control.
                pc.Value("ShortName", Nothing) = m_Device
                pc.Value("Equipment", Nothing) = libBranding.GetBrandingText("Equipment", "")
                m_DevControl.m_Device = m_Device
                m_DevControl.SetValues(pc)

                pnldevOther.Controls.Clear()
                m_DevControl.width = pnldevOther.Width
                m_DevControl.Parent = pnldevOther
                m_DevControl.Dock = DockStyle.Top
                m_DevControl.anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

                ' The panel takes the control's height, and pnlUserMode moves to 5 px below it.
                pnldevOther.Height = m_DevControl.Height
                pnlUserMode.Top = pnldevOther.Bottom + 5
                m_DevControl.Visible = True
            End If

            ' For non-UC devices the first message panel is hidden and pnlMessages1b moves up into
            ' its place.
            pnlMessage1.Visible = False
            pnlMessages1b.Top = pnlMessage1.Top
            setPreviewMsg.Visible = False
        End If

        ' m_SocialLicense ends up as the last license whose "<license>-CRM" text contains ",OSC,"
        ' with commas on both sides, or "CRM" if none does.
        m_SocialLicense = "CRM"
        For Each s As String In libBranding.GetBrandingText("CLIENTLICENSES", "CRM").Split(",")
            If InStr(libBranding.GetBrandingText(s & "-CRM", ""), ",OSC,", vbTextCompare) > 0 Then
                m_SocialLicense = s
            End If
        Next


        ' The registry value defaults to 0 when it is absent, and a missing key yields Nothing,
        ' which & "" turns into "" before IsFalse.
        pnlNet35.Visible = IsFalse(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\NET Framework Setup\NDP\v3.5", "Install", 0) & "")

        setAppType.Items.Clear()
        ' A disabled "Please wait..." placeholder stays in the list until RenderSettingsCrm fills
        ' the application types.
        Dim ppk As New dbPacket("App")
        ppk.Value("Description", Nothing) = QT("Please wait", False, "", "") & "..."
        ppk.ToStringName = "Description"
        setAppType.Items.Add(ppk)
        setAppType.SelectedIndex = 0
        setAppType.Enabled = False

        LoadConfig()
        Me.Height = Math.Min(Me.Height, My.Computer.Screen.WorkingArea.Height)

        ' If add-ins are not loaded yet, RenderSettingsCrm runs on a thread-pool thread with
        ' Nothing. Otherwise it is queued on the UI thread with gxAddins and runs after Load
        ' returns.
        If gxAddins Is Nothing Then
            ThreadPool.QueueUserWorkItem(AddressOf RenderSettingsCrm, Nothing)
        Else
            Me.BeginInvoke(New Delegate_RenderSettingsCrm(AddressOf RenderSettingsCrm), gxAddins)
        End If

        Exit Sub

Err_:
        DealError(Err.Description & "  @  frmConfig.Load")
        Resume Next
    End Sub

    Public Sub ItemClick(ByVal sPage As String, ByVal itm As ctlItem)
        On Error GoTo Err_

        ' "CRM:abc" gives the page "CRM" and the extra "ABC", both uppercased; without a colon the
        ' extra is empty.
        Dim sExtra As Object = UCase(Mid(sPage, InStr(sPage & ":", ":") + 1))
        sPage = UCase(Microsoft.VisualBasic.Left(sPage, InStr(sPage & ":", ":") - 1))

        pnlCRM.Visible = False
        pnlDialing.Visible = False
        pnlInterface.Visible = False
        pnlLog.Visible = False
        pnlTelephony.Visible = False
        pnlVersions.Visible = False
        pnlRecording.Visible = False
        btnDelete.Visible = False
        pnlEvents.Visible = False
        pnlSocial.Visible = False
        ' The CRM edits must be saved while m_CurrPanel still names the page being left, so this
        ' call has to come before the assignment. Clicking a CRM entry while on the CRM page also
        ' saves first.
        If m_CurrPanel = "CRM" Then
            SetCrmConfig()
        End If
        m_CurrPanel = sPage

        Dim p As Panel
        Select Case sPage
            Case "TELEPHONY"
                p = pnlTelephony
            Case "INTERFACE"
                p = pnlInterface
            Case "DIALING"
                p = pnlDialing
            Case "RECORDING"
                p = pnlRecording
            Case "SOCIAL NETWORKING"
                p = pnlSocial
            Case "EVENTS"
                p = pnlEvents
            Case "CRM"
                p = pnlCRM
                LoadCrmConfig(sExtra)
            Case "VERSIONS"
                p = pnlVersions
                Dim coll As ReadOnlyCollection(Of String)
                Dim sDir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
                lProduct.Text = gAppDisplayName
                lVersion.Text = Resources.FileVersionInfo("").Value("Version", Nothing)
                verUrl.Text = libBranding.GetBrandingText("ProductUrl", "")

                Dim sCopy As String = libBranding.GetBrandingText("Copyright", "Galnotec Ltd")
                lCopyright.Text = QT("Copyright", False, "", "") & " © 2011" & IIf(Len(sCopy) > 0, " - ", "") & sCopy

                ' Location is a plain path; a "file:\" prefix (of a CodeBase URI) would be removed here.
                sDir = Replace(sDir, "file:\", "", , , vbTextCompare)

                ' Lists every top-level .dll and .exe next to the running assembly; files for
                ' which FileVersionInfo returns Nothing are left out.
                coll = My.Computer.FileSystem.GetFiles(sDir, FileIO.SearchOption.SearchTopLevelOnly, "*.dll", "*.exe")
                verGrid.Rows.Clear()
                For Each f As String In coll
                    Dim ffi As dbPacket = Resources.FileVersionInfo(f)
                    If ffi Is Nothing Then Continue For
                    verGrid.Rows.Add(My.Resources.Versions16, ffi.Value("Name", Nothing), ffi.Value("Version", Nothing), ffi.Value("DateModified", ""))
                Next f
            Case "LOG"
                p = pnlLog
                logDevices.Rows.Clear()
                logGrid.Rows.Clear()
                ' Each device gets a row with its icon, falling back to Telephony16. Its log
                ' entries are added only when logEnabled is checked, one row per sub-packet with
                ' Time and Data.
                If gAccounts IsNot Nothing Then
                    For Each dv As Interfaces.IDevice In gAccounts
                        If dv Is Nothing Then Continue For
                        Dim dvpic As Image = Nothing
                        dvpic = dv.GetPicture("Icon16")
                        If dvpic Is Nothing Then
                            dvpic = My.Resources.Telephony16
                        End If
                        logDevices.Rows.Add(dvpic, dv.GetProperty("Name"), dv.GetProperty("ShortName"), dv.State)

                        If logEnabled.CheckState = CheckState.Checked Then
                            Dim sDevice As String = dv.GetProperty("Name")
                            Dim pk As dbPacket = dv.GetProperty("Log")
                            ' A device without a log skips only its own log rows; its device row
                            ' has already been added.
                            If pk Is Nothing Then Continue For
                            For Each p1 As dbPacket In pk.SubPackets
                                logGrid.Rows.Add(My.Resources.Log16, p1.Value("Time", Nothing), sDevice, p1.Value("Data", Nothing))
                            Next
                        End If
                    Next
                End If
            ' For an unknown page every panel stays hidden and the header keeps its old text,
            ' although m_CurrPanel has already changed.
            Case Else
                Exit Sub
        End Select

        ' itm may be Nothing, in which case the header picture and text are left unchanged.
        If itm IsNot Nothing Then
            lblPagePic.Image = itm.Pic.Image
            lblPageText.Text = itm.Text
        End If
        p.BringToFront()
        p.Visible = True

        Exit Sub

Err_:
        DealError(Err.Description & "  @  frmConfig.ItemClick")
        Resume Next
    End Sub

    Public Sub SetCrmConfig()
        On Error GoTo Err_
        ' pnlCRM.Tag holds the Id of the entry being edited; when it is empty, or GetCrmConfig
        ' returns Nothing, nothing is saved.
        Dim sInitialId As String = pnlCRM.Tag
        Dim sModeId As String = CType(cmbMode.SelectedItem, dbPacket).Id

        Dim pk As dbPacket = GetCrmConfig()
        Dim sMode As String = "CRM"
        Dim sCrmType As String

        If Len(sInitialId) = 0 Or pk Is Nothing Then Exit Sub

        ' sCrmType is the text after the first "." of ShortName, or empty if there is no dot.
        sCrmType = Mid(pk.Value("ShortName", Nothing), InStr(pk.Value("ShortName", Nothing) & ".", ".") + 1)
        If UCase(pk.Value("ShortName", Nothing)) = "DEVOUTLOOK.DEVICE" Then
            If InStr(libBranding.GetBrandingText("CLIENTLICENSES", ""), "OUTLOOK", vbTextCompare) > 0 Then
                sMode = "OUTLOOK"
            End If
        End If

        ' The first license whose "<license>-CRM" text mentions the type wins, overriding the
        ' Outlook result above.
        For Each s As String In libBranding.GetBrandingText("CLIENTLICENSES", "").Split(",")
            If InStr(libBranding.GetBrandingText(s & "-CRM", ""), sCrmType, vbTextCompare) > 0 Then
                sMode = s
                Exit For
            End If
        Next

        ' If only the base CRM license covers the type but another mode is selected, the user is
        ' warned and the combo resets to CRM. If another mode is required and the selected
        ' license's list does not include it, the combo switches to that mode. A selected "CRM"
        ' never warns.
        If sMode = "CRM" And Not (sModeId = "CRM") Then
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-CRM", "CRM"), ""), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, "CRM")
        ElseIf Not (sMode = sModeId) And Not (sModeId = "CRM") Then
            If InStr(libBranding.GetBrandingText(sModeId & "-CRM", ""), sMode, vbTextCompare) = 0 Then
                MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & sMode, sMode), ""), MsgBoxStyle.Exclamation, gAppDisplayName)
                SetComboId(cmbMode, sMode)
            End If
        End If

        pk.Value("Id", Nothing) = sInitialId
        pk.Value("Name", Nothing) = setAppName.Text
        ' Disabled is "1" unless setAppEnable.Tag is "ENABLE".
        pk.Value("Disabled", Nothing) = IIf(setAppEnable.Tag = "ENABLE", "1", "0")

        ' A known Id replaces its packet and renames the navigation item tagged "CRM:<id>". A new
        ' Id is added to cfgCrm and gets a new item in the integration section.
        If cfgCrm.ContainsKey(sInitialId) Then
            cfgCrm(sInitialId) = pk
            For Each c As Control In m_secCrm.ItemPanel.Controls
                If c.Tag = "CRM:" & sInitialId Then
                    c.Text = setAppName.Text
                End If
            Next
        Else
            cfgCrm.Add(sInitialId, pk)
            m_secCrm.Add("CRM:" & pnlCRM.Tag, setAppName.Text, True)
        End If
        Exit Sub

Err_:
        DealError(Err.Description + " @ frmConfig.SetCrmConfig")
        Resume Next
    End Sub
End Class
