''' <summary>
''' The grid row fillers, the event/recording/social/CRM handlers and the nested delegates of
''' frmConfig.
''' </summary>
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' RenderSettingsCrm uses this to call itself again on the UI thread through BeginInvoke. A
    ''' non-Nothing state, the add-in packet, selects its second phase, which fills the combo.
    ''' </summary>
    Delegate Sub Delegate_RenderSettingsCrm(ByVal state As Object)
    ''' <summary>
    ''' Udp_Async uses this to hand the detected server address from its pool thread to Udp_Set,
    ''' which runs on the form's thread.
    ''' </summary>
    Delegate Sub Udp_Set_Delegate(ByVal sAddress As String)

    ''' <summary>
    ''' grdDialing columns: icon, Type, Application/Domain, Form/Page, Textbox. The row Tag keeps the
    ''' rule packet, which GetDialingBoxes saves.
    ''' </summary>
    Private Sub SetDialRow(ByVal nRow As Integer, ByVal xRule As UCClient.dbPacket)
        ' A failing step is reported through DealError and execution resumes at the next
        ' statement, so the Tag is still assigned after a cell fails to set.
        On Error GoTo ErrorHandler

        With grdDialing.Rows(nRow)
            ' Only a Type of "Windows", in any letter case, gets the application icon. Any other
            ' value, including an empty or missing Type, gets the browser icon: "windows" gives
            ' Application16 and "Web" gives IE16.
            .Cells(0).Value = IIf(UCase(xRule.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16)
            ' Cell 1 shows QT of the Type, while the Tag below keeps the packet's own Type value.
            .Cells(1).Value = QT(CStr(xRule.Value("Type")))
            .Cells(2).Value = xRule.Value("Application")
            .Cells(3).Value = xRule.Value("Form")
            .Cells(4).Value = xRule.Value("Textbox")
            ' The packet object itself becomes the row's Tag, so the edit handler reads it back
            ' from the selected row and export appends it as it stands. Calling this for an
            ' existing row replaces the Tag.
            .Tag = xRule
        End With

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.SetDialRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' grdRecording columns: icon, Type, Application/Domain, Form/Page, Title.
    ''' </summary>
    Private Sub SetRecRow(ByVal nRow As Integer, ByVal xApp As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        ' The layout matches the dialing grid except for column 4, which shows the rule's Title
        ' instead of its Textbox.
        With grdRecording.Rows(nRow)
            .Cells(0).Value = IIf(UCase(xApp.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16)
            .Cells(1).Value = QT(CStr(xApp.Value("Type")))
            .Cells(2).Value = xApp.Value("Application")
            .Cells(3).Value = xApp.Value("Form")
            .Cells(4).Value = xApp.Value("Title")
            ' ExportSettings writes each row's Tag, so every row that this method fills can be
            ' exported.
            .Tag = xApp
        End With

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.SetRecRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' grdEvents columns: icon, Event, Application, Parameters, Text. The packet is frmEvent's
    ''' Configuration {Id, Category, Text, Application, Parameters}.
    ''' </summary>
    Private Sub SetEventRow(ByVal nRow As Integer, ByVal xEvent As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        With grdEvents.Rows(nRow)
            ' The icon is chosen by Id, not by Type. Only an Id of "BUTTON", in any case, gets the
            ' custom-event picture, and every other Id gets the telephony icon.
            .Cells(0).Value = IIf(UCase(xEvent.Value("Id")) = "BUTTON", Resources.GetPicture("CustomEvent16"), My.Resources.Telephony16)
            ' Both parts go through QT and are joined by ": ". Category "Call" and Id "Ringing"
            ' show as QT("Call") followed by ": " and QT("Ringing").
            .Cells(1).Value = QT(CStr(xEvent.Value("Category"))) & ": " & QT(CStr(xEvent.Value("Id")))
            .Cells(2).Value = xEvent.Value("Application")
            .Cells(3).Value = xEvent.Value("Parameters")
            .Cells(4).Value = xEvent.Value("Text")
            .Tag = xEvent
        End With

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.SetEventRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' grdSocial columns: icon, Name, Type, State. The packet is a Configuration as the CRM page
    ''' builds it (ShortName, Filename, Name, Id, Disabled and the add-in's options).
    ''' </summary>
    Private Sub SetSocRow(ByVal nRow As Integer, ByVal xSocial As UCClient.dbPacket)
        On Error GoTo ErrorHandler

        With grdSocial.Rows(nRow)
            ' Every social row gets the blank icon, whatever its type.
            .Cells(0).Value = My.Resources.Blank1
            .Cells(1).Value = xSocial.Value("Name")
            .Cells(2).Value = xSocial.Value("ShortName")
            ' Disabled defaults to "0" when absent, so an entry without the value is shown as
            ' Enabled.
            .Cells(3).Value = IIf(IsTrue(xSocial.Value("Disabled", "0")), QT("Disabled"), QT("Enabled"))
            .Tag = xSocial
        End With

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.SetSocRow")
        Resume Next
    End Sub

    ''' <summary>
    ''' Restacks the add-in's option panels from the top, sizes pnlCRMOptions to hold them and moves
    ''' pnlCRMTest below it. Called with Nothing arguments by SetApp.
    ''' </summary>
    Private Sub pnlCRMOptions_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler

        ' nTop adds up the heights, so each control sits directly under the one before it, in
        ' Controls order and with no gap.
        Dim nTop As Integer = 0
        For Each ctl As Control In pnlCRMOptions.Controls
            ctl.Top = nTop
            nTop += ctl.Height
        Next
        ' With no controls the panel height becomes 0, so pnlCRMTest ends up 6 pixels below the
        ' panel's top.
        pnlCRMOptions.Height = nTop
        pnlCRMTest.Top = pnlCRMOptions.Bottom + 6

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.pnlCRMOptions_Resize")
        Resume Next
    End Sub

    Private Sub setEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setEventImport.Click, setEventEdit.Click, setEventDelete.Click, setEventAdd.Click, setEventExport.Click
        On Error GoTo ErrorHandler

        ' The control name is compared in upper case. With no Case Else, a renamed button does
        ' nothing.
        Select Case UCase(sender.name)
            Case "SETEVENTADD", "SETEVENTEDIT"
                ' Add and Edit share the frmEvent dialog. Add starts from an empty "Configuration"
                ' packet, and Edit starts from the selected row's Tag.
                Dim bAdd As Boolean = (UCase(sender.name) = "SETEVENTADD")
                Dim xp As UCClient.dbPacket
                If bAdd Then
                    xp = New UCClient.dbPacket("Configuration")
                Else
                    ' Edit needs a selected row, because SelectedRows(0) raises when nothing is
                    ' selected.
                    xp = DirectCast(grdEvents.SelectedRows(0).Tag, UCClient.dbPacket)
                End If
                Dim xfrm As New frmEvent()
                xfrm.Owner = Me
                ' Only a successful result changes the grid. On cancel nothing is added or
                ' rewritten.
                Dim xr As UCClient.dbResult = xfrm.AttemptConfigure(IIf(bAdd, QT("Add"), QT("Edit")), xp)
                If xr.Success Then
                    If bAdd Then
                        ' Rows.Add puts the blank image in the first cell and returns the new
                        ' row's index, which SetEventRow then fills. With 3 rows already present,
                        ' the index is 3.
                        SetEventRow(grdEvents.Rows.Add(My.Resources.Blank1), xr.Packet)
                    Else
                        ' The returned packet replaces the selected row's cells and Tag in place.
                        SetEventRow(grdEvents.SelectedRows(0).Index, xr.Packet)
                    End If
                End If
            Case "SETEVENTDELETE"
                grdEvents.Rows.Remove(grdEvents.SelectedRows(0))
                ' The selection handler is run again by hand after the removal, with Nothing for
                ' sender and e.
                grdEvents_SelectionChanged(Nothing, Nothing)
            Case "SETEVENTIMPORT"
                ' ImportSettings returns Nothing on cancel or on an invalid file, leaving the grid
                ' unchanged. Imported rows are appended after the existing ones.
                Dim xs As UCClient.dbPacket = ImportSettings("events.settings")
                If xs Is Nothing Then Return
                For Each xp As UCClient.dbPacket In xs.SubPackets
                    SetEventRow(grdEvents.Rows.Add(My.Resources.Blank1), xp)
                Next
            Case "SETEVENTEXPORT"
                ExportSettings(grdEvents, "events.settings")
        End Select

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setEvent_Click")
        Resume Next
    End Sub

    Private Sub setRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setRecImport.Click, setRecEdit.Click, setRecDelete.Click, setRecAdd.Click, setRecExport.Click
        On Error GoTo ErrorHandler

        Select Case UCase(sender.name)
            ' frmRecDetect is opened with an empty packet. Its result carries an optional
            ' Modify\MuteOn flag and an "Add" sub-packet holding one rule per new row.
            Case "SETRECADD"
                Dim xfrm As New frmRecDetect()
                xfrm.Owner = Me
                Dim xr As UCClient.dbResult = xfrm.AttemptConfigure("", New UCClient.dbPacket())
                If xr.Success Then
                    ' When MuteOn is absent, the current check state is the default, so the box
                    ' keeps its value. Changing it runs setRecMute_CheckedChanged, which enables
                    ' or disables grdRecording.
                    setRecMute.Checked = IsTrue(xr.Packet.Value("Modify\MuteOn", setRecMute.Checked))
                    For Each xp As UCClient.dbPacket In xr.Packet.SubPacket("Add").SubPackets
                        SetRecRow(grdRecording.Rows.Add(My.Resources.Blank1), xp)
                    Next
                End If
            Case "SETRECEDIT"
                ' Recording rules are edited in frmDialRec through AttemptConfigureRec, the same
                ' form that edits dialing rules through AttemptConfigureDial.
                Dim xfrm As New frmDialRec()
                xfrm.Owner = Me
                Dim xr As UCClient.dbResult = xfrm.AttemptConfigureRec(QT("Edit"), DirectCast(grdRecording.SelectedRows(0).Tag, UCClient.dbPacket))
                If xr.Success Then
                    SetRecRow(grdRecording.SelectedRows(0).Index, xr.Packet)
                End If
            Case "SETRECDELETE"
                grdRecording.Rows.Remove(grdRecording.SelectedRows(0))
                grdRecording_SelectionChanged(Nothing, Nothing)
            Case "SETRECIMPORT"
                Dim xs As UCClient.dbPacket = ImportSettings("recording.settings")
                If xs Is Nothing Then Return
                For Each xp As UCClient.dbPacket In xs.SubPackets
                    SetRecRow(grdRecording.Rows.Add(My.Resources.Blank1), xp)
                Next
            Case "SETRECEXPORT"
                ExportSettings(grdRecording, "recording.settings")
        End Select

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setRec_Click")
        Resume Next
    End Sub

    Private Sub setRecMute_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setRecMute.CheckedChanged
        On Error GoTo ErrorHandler

        ' The recording rules can be edited only while muting is switched on.
        grdRecording.Enabled = setRecMute.Checked

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setRecMute_CheckedChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Import for the events and recording grids, as setDialApp_Click does for dialing: the file's
    ''' "Settings" root holds one sub-packet per row. Nothing when cancelled or unreadable.
    ''' </summary>
    Private Function ImportSettings(ByVal sFile As String) As UCClient.dbPacket
        On Error GoTo ErrorHandler

        ' dlgImport is shared with the dialing import, so the name, filter and title are set on
        ' every call.
        dlgImport.FileName = sFile
        dlgImport.Filter = QT("Settings file") & "|*.settings"
        dlgImport.Title = QT("Import settings")
        If dlgImport.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return Nothing

        Dim xs As UCClient.dbPacket = UCClient.UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(dlgImport.FileName))
        ' An unparsable or invalid file also returns Nothing, so callers cannot tell it apart from
        ' a cancel.
        If xs Is Nothing OrElse xs.Valid = False Then Return Nothing
        Return xs

' This handler returns Nothing instead of resuming, so any failure ends the import with no rows
' added.
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.ImportSettings")
        Return Nothing
    End Function

    Private Sub ExportSettings(ByVal grd As DataGridView, ByVal sFile As String)
        On Error GoTo ErrorHandler

        dlgExport.FileName = sFile
        dlgExport.Filter = QT("Settings file") & "|*.settings"
        dlgExport.Title = QT("Export settings")
        If dlgExport.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

        ' Each row's Tag is appended in grid order under a "Settings" root, and ImportSettings
        ' reads back its sub-packets. Two rows give a root with two sub-packets.
        Dim xs As New UCClient.dbPacket("Settings")
        For Each xr As DataGridViewRow In grd.Rows
            xs.Append(xr.Tag)
        Next
        ' False overwrites any existing file instead of appending to it.
        My.Computer.FileSystem.WriteAllText(dlgExport.FileName, xs.OuterXml, False)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.ExportSettings")
        Resume Next
    End Sub

    Private Sub setSoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setSocEdit.Click, setSocDelete.Click, setSocAdd.Click
        On Error GoTo ErrorHandler

        ' The social grid has only Add, Edit and Delete, with no import or export.
        Select Case UCase(sender.name)
            Case "SETSOCADD", "SETSOCEDIT"
                Dim bAdd As Boolean = (UCase(sender.name) = "SETSOCADD")
                Dim xp As UCClient.dbPacket = Nothing
                ' Add passes Nothing, which EditSocial treats as a new entry with a fresh Id. Edit
                ' passes the selected row's Tag.
                If Not bAdd Then xp = DirectCast(grdSocial.SelectedRows(0).Tag, UCClient.dbPacket)
                xp = EditSocial(IIf(bAdd, QT("Add"), QT("Edit")), xp)
                ' Nothing means the box was cancelled or closed with no type chosen, so the grid
                ' is left as it was.
                If xp Is Nothing Then Exit Sub
                If bAdd Then
                    SetSocRow(grdSocial.Rows.Add(My.Resources.Blank1), xp)
                Else
                    SetSocRow(grdSocial.SelectedRows(0).Index, xp)
                End If
            Case "SETSOCDELETE"
                grdSocial.Rows.Remove(grdSocial.SelectedRows(0))
                grdSocial_SelectionChanged(Nothing, Nothing)
        End Select

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setSoc_Click")
        Resume Next
    End Sub

    Private Sub grdSocial_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdSocial.SelectionChanged
        On Error GoTo ErrorHandler

        ' The same value gates both buttons, because Edit and Delete both act on the selected row.
        setSocDelete.Enabled = (grdSocial.SelectedRows.Count > 0)
        setSocEdit.Enabled = setSocDelete.Enabled

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.grdSocial_SelectionChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Asks for the add-in (from the integration list setAppType holds once RenderSettingsCrm has
    ''' run), the name and the add-in's own options of a social network entry. Returns the "Social"
    ''' packet as SetCrmConfig builds a CRM entry (options, ShortName, Filename, Name, Id, Disabled),
    ''' or Nothing when cancelled. The entry needs the licence whose "-CRM" list names OSC
    ''' (m_SocialLicense): the licence combo is switched to it, as SetCrmConfig does.
    ''' </summary>
    Private Function EditSocial(ByVal sCaption As String, ByVal xSocial As UCClient.dbPacket) As UCClient.dbPacket
        On Error GoTo ErrorHandler

        ' The entry box is a plain Form built here. Its Tag carries the entry being edited, so the
        ' type handler can fill the option controls from it.
        Dim xfrm As New Form()
        xfrm.Name = "frmSocial"
        xfrm.Text = sCaption
        xfrm.Font = Me.Font
        xfrm.FormBorderStyle = FormBorderStyle.FixedDialog
        xfrm.MaximizeBox = False
        xfrm.MinimizeBox = False
        xfrm.ShowInTaskbar = False
        xfrm.StartPosition = FormStartPosition.CenterParent
        ' Height 112 holds the type row, the name row and the buttons, with an empty options panel
        ' at y 70. The type handler grows the box by the panel's height, and the bottom-anchored
        ' buttons move down with it.
        xfrm.ClientSize = New Size(380, 112)
        xfrm.Tag = xSocial
        Lbl(xfrm, QT("Type") & ":", 12, 12, 80)
        Dim cmbType As ComboBox = Cmb("cmbType", xfrm, 100, 12, 268)
        ' Index 0 of setAppType is the "(Please select)" placeholder that RenderSettingsCrm adds,
        ' so copying starts at 1. The same packet objects are added, not new ones.
        For i As Integer = 1 To setAppType.Items.Count - 1
            cmbType.Items.Add(setAppType.Items(i))
        Next
        Lbl(xfrm, QT("Name") & ":", 12, 41, 80)
        Dim txtName As TextBox = Ctl(Of TextBox)("txtName", xfrm, "", 100, 41, 268, 23)
        Dim pnlOptions As Panel = Ctl(Of Panel)("pnlOptions", xfrm, "", 0, 70, 380, 0)
        xfrm.AcceptButton = Btn("btnOK", xfrm, QT("OK"), 192, 76)
        xfrm.CancelButton = Btn("btnCancel", xfrm, QT("Cancel"), 283, 76)
        CType(xfrm.AcceptButton, Button).DialogResult = Windows.Forms.DialogResult.OK
        CType(xfrm.CancelButton, Button).DialogResult = Windows.Forms.DialogResult.Cancel
        CType(xfrm.AcceptButton, Button).Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        CType(xfrm.CancelButton, Button).Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' The handler is attached before SetComboId, so choosing an existing entry's type builds
        ' its option panels straight away.
        AddHandler cmbType.SelectedIndexChanged, AddressOf cmbSocialType_SelectedIndexChanged
        If xSocial IsNot Nothing Then
            SetComboId(cmbType, xSocial.Value("ShortName"))
            ' An existing entry's type is locked, as it is on the CRM page once an entry exists.
            cmbType.Enabled = False
            txtName.Text = xSocial.Value("Name")
        End If

        ' Pressing OK with no type chosen is treated the same as cancelling.
        If xfrm.ShowDialog(Me) <> Windows.Forms.DialogResult.OK OrElse cmbType.SelectedItem Is Nothing Then Return Nothing

        Dim xApp As UCClient.dbPacket = cmbType.SelectedItem
        Dim xp As New UCClient.dbPacket("Social")
        ' The last child of each option panel is the add-in's control, as GetCrmConfig reads it.
        For Each ctlPanel As Control In pnlOptions.Controls
            ' GetValues is called late-bound through CObj, so the add-in's control must expose it.
            ' Each packet it returns becomes a top-level value of the entry.
            For Each xOption As UCClient.dbPacket In CObj(ctlPanel.Controls(ctlPanel.Controls.Count - 1)).GetValues.SubPackets
                xp.Append(xOption)
            Next
        Next
        ' A new entry gets an upper-case GUID as its Id and starts enabled. An edited entry keeps
        ' its Id and its Disabled state.
        If xSocial Is Nothing Then
            xp.Value("Id") = UCase(GetGuid())
            xp.Value("Disabled") = "0"
        Else
            xp.Value("Id") = xSocial.Value("Id")
            xp.Value("Disabled") = xSocial.Value("Disabled", "0")
        End If
        ' A blank name falls back to the add-in's description. An empty name with description
        ' "Foo" stores "Foo".
        xp.Value("Name") = IIf(Len(txtName.Text) > 0, txtName.Text, xApp.Value("Description"))
        ' ShortName stores the add-in's Name, its full type name, which is also its combo Id, so
        ' SetComboId finds it again when the entry is edited.
        xp.Value("ShortName") = xApp.Value("Name")
        xp.Value("Filename") = xApp.Value("Filename")

        ' The licence check runs only when cmbMode has items. Either "CRM" or m_SocialLicense
        ' passes. Otherwise a warning is shown and the combo is switched, but the entry is still
        ' returned.
        Dim sModeId As String = GetComboId(cmbMode)
        If cmbMode.Items.Count > 0 And Not (sModeId = m_SocialLicense) And Not (sModeId = "CRM") Then
            ' The licence is named by the branding text "License-" plus its id, falling back to
            ' the id itself.
            MsgBox(QT("The '<1>' license is required for this integration.", False, libBranding.GetBrandingText("License-" & m_SocialLicense, m_SocialLicense), ""), MsgBoxStyle.Exclamation, gAppDisplayName)
            SetComboId(cmbMode, m_SocialLicense)
        End If
        Return xp

ErrorHandler:
        DealError(Err.Description & " @ frmConfig.EditSocial")
        Resume Next
    End Function

    ''' <summary>
    ''' Shows the chosen add-in's option panels in the social entry box, stacked as SetApp stacks
    ''' them on the CRM page and filled from the entry being edited (the box's Tag); the box grows
    ''' to hold them. The type already shown keeps its panels.
    ''' </summary>
    Private Sub cmbSocialType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrorHandler

        ' The box is found from the sender, so this handler needs no stored reference to the form
        ' EditSocial built.
        Dim xfrm As Form = CType(sender, Control).FindForm()
        Dim pnlOptions As Control = xfrm.Controls("pnlOptions")
        Dim xApp As UCClient.dbPacket = CType(sender, ComboBox).SelectedItem
        Dim xConfig As UCClient.dbPacket = xfrm.Tag
        If xConfig Is Nothing Then xConfig = New UCClient.dbPacket("Configuration")
        ' Combo items are the add-in packets themselves, so a reference compare detects a
        ' re-selection of the shown type and keeps the values already typed.
        If pnlOptions.Controls.Count > 0 AndAlso pnlOptions.Tag Is xApp Then Exit Sub
        ' The old panel height is remembered so the box changes only by the difference. An old
        ' height of 60 and a new one of 90 raise ClientSize height by 30.
        Dim nHeight As Integer = pnlOptions.Height
        pnlOptions.Controls.Clear()
        pnlOptions.Height = 0
        pnlOptions.Tag = xApp

        ' Filename is relative to the program folder, and Name is the full type name. If no object
        ' is created, the panel stays empty and the box returns to its base height.
        Dim objCustom As UCClient.Interfaces.IDevice = CreateNetObjectFrom(My.Application.Info.DirectoryPath & "\" & xApp.Value("Filename"), xApp.Value("Name"))
        If objCustom IsNot Nothing Then
            ' Translation is set before any configuration control is requested from the add-in.
            objCustom.SetProperty("Translation", gTranslate)
            For Each xTag As UCClient.dbPacket In objCustom.GetProperty("ConfigurationControls").SubPackets
                Dim objControl As Control = Nothing
                objControl = objCustom.GetProperty(xTag.Value("Id"))
                ' Ids that the add-in lists but returns no control for are skipped.
                If objControl Is Nothing Then Continue For
                Dim objPanel As New ctlConfigPanel
                objPanel.Parent = pnlOptions
                ' Each panel is placed at the running height, which then grows by that panel's
                ' height, so the panels stack from the top.
                objPanel.Location = New Point(0, pnlOptions.Height)
                objPanel.Width = pnlOptions.Width
                ' xConfig supplies the current values. For a new entry it is an empty
                ' "Configuration" packet.
                objPanel.SetConfigControl(QT(xTag.Value("Name")), objControl, xConfig)
                pnlOptions.Height += objPanel.Height
            Next
        End If
        xfrm.ClientSize = New Size(xfrm.ClientSize.Width, xfrm.ClientSize.Height - nHeight + pnlOptions.Height)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.cmbSocialType_SelectedIndexChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' The one-time hints are marked shown under User\Hint; removing those marks shows them again
    ''' once the settings are saved.
    ''' </summary>
    Private Sub btnClearHints_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearHints.Click
        On Error GoTo ErrorHandler

        ' The whole User\Hint branch is removed in a single call.
        m_Config.Remove("User\Hint")

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.btnClearHints_Click")
        Resume Next
    End Sub

    Private Sub btnClearRecent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearRecent.Click, btnClearHistory.Click
        On Error GoTo ErrorHandler

        ' Both the Clear Recent and Clear History buttons make this same call.
        gTrayMenu.ClearRecent()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.btnClearRecent_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Clearing the box gives back at once the sound muted for a call in progress; checking it
    ''' mutes from the next call.
    ''' </summary>
    Private Sub setSoundMute_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setSoundMute.CheckedChanged
        On Error GoTo ErrorHandler

        ' Unmuting is skipped while gTrayMenu is Nothing.
        If Not setSoundMute.Checked AndAlso gTrayMenu IsNot Nothing Then gTrayMenu.MuteSound(False)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setSoundMute_CheckedChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Removes the shown CRM integration from cfgCrm and from the navigation list, clears
    ''' pnlCRM.Tag so that neither ItemClick nor Save writes it back, and shows "(Add new)".
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        On Error GoTo ErrorHandler

        ' Navigation items are tagged "CRM:" followed by the id, and the bare "CRM:" item is "(Add
        ' new)".
        Dim sId As String = CStr(pnlCRM.Tag)
        Dim itmDelete As Control = Nothing
        Dim itmNew As ctlItem = Nothing
        cfgCrm.Remove(sId)
        For Each c As Control In m_secCrm.ItemPanel.Controls
            If c.Tag = "CRM:" & sId Then itmDelete = c
            If c.Tag = "CRM:" Then itmNew = c
        Next
        m_secCrm.ItemPanel.Controls.Remove(itmDelete)
        m_secCrm.RedrawSize()
        ' The tag is cleared before ItemClick, so ItemClick finds no current entry to write back.
        pnlCRM.Tag = ""
        ItemClick("CRM:", itmNew)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.btnDelete_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' For a new entry (setAppEnable.Tag "SET") the chosen add-in's option panels are shown and the
    ''' name defaults to its description. A click that leaves the shown type chosen keeps its panels.
    ''' </summary>
    Private Sub setAppType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppType.SelectedIndexChanged, setAppType.Click
        On Error GoTo ErrorHandler

        ' Only a new, unsaved entry reacts, and only once the add-in list is filled. Or evaluates
        ' both tests every time.
        If setAppEnable.Tag <> "SET" Or Not m_CrmReady Then Exit Sub

        Dim xApp As UCClient.dbPacket = setAppType.SelectedItem
        If pnlCRMOptions.Controls.Count > 0 AndAlso pnlCRMOptions.Tag Is xApp Then Exit Sub
        ' The name defaults only when a real type past the placeholder is chosen and the box is
        ' empty, so a typed name is never overwritten.
        If setAppType.SelectedIndex > 0 And Len(setAppName.Text) = 0 Then setAppName.Text = xApp.Value("Description")
        pnlCRMOptions.Enabled = True
        pnlCRMTest.Enabled = True
        pnlCRMOptions.Controls.Clear()
        pnlCRMTest.Visible = False
        ' pnlCRM.Tag is still empty here for an unsaved entry, and setAppEnable_Click replaces it
        ' with a GUID.
        SetApp(xApp, CStr(pnlCRM.Tag))
        ' The Tag is set after SetApp, so a later click on the same item skips the rebuild through
        ' the check above.
        pnlCRMOptions.Tag = xApp

        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ frmConfig.setAppType_SelectedIndexChanged")
        Resume Next
    End Sub

End Class
