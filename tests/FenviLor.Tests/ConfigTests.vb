''' <summary>
''' The settings dialog (frmConfig), page by page, opened as the start opens it: each page shows
''' the settings it is given, takes changes, and Save returns them; through the tray's Settings
''' action the start saves them and the running program follows them.
''' </summary>
Public Class ConfigTests

  ''' <summary>
  ''' xUnit builds a new instance of the class for each test, so every test starts signed in.
  ''' </summary>
  Public Sub New()
    Fixture.SignIn()
  End Sub

  <Fact>
  Public Sub TelephonyPageSavesTheServerTheSignInAndWhereTheDeviceSettingsLive()
    ' RunDialog returns what AttemptConfigure gave back, and its Packet is the saved settings.
    ' ItemClick with a page name switches pages the way the section list does.
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         f.ItemClick("Telephony", Nothing)
                                         Find(f, "setServer").Text = "127.0.0.1"
                                         Find(f, "setDeviceAddress").Text = "202"
                                         CType(Find(f, "setUserMode3"), RadioButton).Checked = True
                                         CType(Find(f, "setDeviceMode2"), RadioButton).Checked = True
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Assert.Equal("127.0.0.1", CStr(xSaved.Value("Machine\Server")))
    ' The radio buttons are saved as words. The third user mode is NONE and the second device mode
    ' is USER.
    Assert.Equal("NONE", CStr(xSaved.Value("Machine\UserMode")))
    Assert.Equal("USER", CStr(xSaved.Value("Machine\DeviceMode")))
    ' With the device mode USER, the device address goes under User\Devices\MainDevice and nothing
    ' is written under Machine\Devices.
    Assert.Equal("202", CStr(xSaved.Value("User\Devices\MainDevice\Device")))
    Assert.False(xSaved.SubPacket("Machine\Devices").Valid)

    ' Reopened on the saved packet, so each page must read back exactly what it wrote. With user
    ' mode NONE, the user name box is disabled.
    RunDialog(Sub(f)
                Assert.Equal("127.0.0.1", Find(f, "setServer").Text)
                Assert.Equal("202", Find(f, "setDeviceAddress").Text)
                Assert.True(CType(Find(f, "setUserMode3"), RadioButton).Checked)
                Assert.False(Find(f, "setUserName").Enabled)
                Assert.True(CType(Find(f, "setDeviceMode2"), RadioButton).Checked)
              End Sub, xSaved)
  End Sub

  <Fact>
  Public Sub InterfacePageSavesCallActionsPreviewsSoundsAndSkin()
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         f.ItemClick("Interface", Nothing)
                                         ' SelectId picks a combo entry by its packet Id, not by
                                         ' its shown text, so the saved values are these Ids.
                                         SelectId(Find(f, "setRingingAction"), "Showphonewindow")
                                         SelectId(Find(f, "setAnswerAction"), "Showcontact")
                                         CType(Find(f, "setPreviewMsg"), CheckBox).Checked = False
                                         Find(f, "setRingingSound").Text = "/tmp/ring.wav"
                                         CType(Find(f, "setSoundMute"), CheckBox).Checked = True
                                         SelectId(Find(f, "cmbBranding"), "NONE")
                                         CType(Find(f, "setSysStartup"), CheckBox).Checked = False
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Assert.Equal("Showphonewindow", CStr(xSaved.Value("User\Interface\RingingAction")))
    Assert.Equal("Showcontact", CStr(xSaved.Value("User\Interface\AnswerAction")))
    ' Check boxes are saved as the strings "1" and "0". Startup lives at User\AutoStart, outside
    ' the Interface branch.
    Assert.Equal("0", CStr(xSaved.Value("User\Interface\PreviewMessage")))
    Assert.Equal("/tmp/ring.wav", CStr(xSaved.Value("User\Interface\RingingSound")))
    Assert.Equal("1", CStr(xSaved.Value("User\Interface\SoundMute")))
    Assert.Equal("NONE", CStr(xSaved.Value("User\Interface\Branding")))
    Assert.Equal("0", CStr(xSaved.Value("User\AutoStart")))

    RunDialog(Sub(f)
                Assert.Equal("Showphonewindow", SelectedId(Find(f, "setRingingAction")))
                Assert.False(CType(Find(f, "setPreviewMsg"), CheckBox).Checked)
                Assert.Equal("/tmp/ring.wav", Find(f, "setRingingSound").Text)
                Assert.True(CType(Find(f, "setSoundMute"), CheckBox).Checked)
                Assert.Equal("NONE", SelectedId(Find(f, "cmbBranding")))
                Assert.False(CType(Find(f, "setSysStartup"), CheckBox).Checked)
              End Sub, xSaved)
  End Sub

  <Fact>
  Public Sub SavedSettingsReachTheRunningProgram()
    ' A hint is set beforehand so the Clear hints click can be seen emptying it.
    Common.SaveSetting("User\Hint\MuteSound", "1")
    ' Unlike RunDialog, RunSettings goes through the tray's Settings action, so the start itself
    ' saves the result and the running program must follow it.
    RunSettings(Sub(f)
                  f.ItemClick("Interface", Nothing)
                  CType(Find(f, "setPreviewCall"), CheckBox).Checked = False
                  Click(f, "btnClearHints")
                  f.ItemClick("Dialing", Nothing)
                  CType(Find(f, "setDialClipboard"), CheckBox).Checked = True
                  Click(f, "btnSave")
                End Sub)
    Dim oPhone As UCClient.Interfaces.IDeviceTelephony = CType(gDevice, UCClient.Interfaces.IDeviceTelephony)
    Try
      Assert.Equal("", Common.GetSetting("User\Hint\MuteSound", ""))

      ' A number copied to the clipboard is offered for dialing.
      Clipboard.SetText("01632 960032")
      ' The clipboard change is noticed asynchronously, so the tray icon's Tag is polled. The
      ' number is offered with its space removed.
      WaitFor(Function() CStr(gTrayMenu.TrayIcon.Tag) = "Dial(01632960032)")
      Assert.Equal("Dial(01632960032)", CStr(gTrayMenu.TrayIcon.Tag))

      ' A call from outside rings without a preview.
      IO.File.WriteAllText(IO.Path.Combine(Fixture.Folder, "cfgcall.tmp"), "<Call><From>01632960031</From><Name>Quill</Name></Call>")
      IO.File.Move(IO.Path.Combine(Fixture.Folder, "cfgcall.tmp"), IO.Path.Combine(Fixture.DropFolder, "cfgcall.xml"))
      WaitFor(Function() gDevice.State = "RINGING")
      Assert.Equal("RINGING", gDevice.State)
      ' "*" asks for the current call's connection id. It is compared with each preview window's
      ' Tag, so only a preview of this call counts.
      Dim sCall As String = oPhone.GetConnectionId("*")
      ' Gives a preview time to open before checking that none is shown.
      Fixture.Pump(500)
      For Each fOpen As Form In Application.OpenForms
        Assert.False(fOpen.Name = "frmPreview" AndAlso fOpen.Visible AndAlso CStr(fOpen.Tag) = sCall, "the call was previewed")
      Next
    Finally
      ' Hangs up if the call still rings, then restores call previews and clipboard dialing
      ' through the Settings action. This leaves the device on hook and the running settings as
      ' the other tests expect.
      If gDevice.State <> "ONHOOK" Then gTrayMenu.RaiseAction("Hangup(ConnectionId=" & oPhone.GetConnectionId("*") & ")", New dbPacket)
      WaitFor(Function() gDevice.State = "ONHOOK")
      RunSettings(Sub(f)
                    f.ItemClick("Interface", Nothing)
                    CType(Find(f, "setPreviewCall"), CheckBox).Checked = True
                    f.ItemClick("Dialing", Nothing)
                    CType(Find(f, "setDialClipboard"), CheckBox).Checked = False
                    Click(f, "btnSave")
                  End Sub)
    End Try
  End Sub

  <Fact>
  Public Sub DialingRulesAreAddedEditedDeletedAndSaved()
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         f.ItemClick("Dialing", Nothing)
                                         Dim grd As DataGridView = CType(Find(f, "grdDialing"), DataGridView)
                                         ' Each rule is added through the frmDialRec box. Adding a
                                         ' rule also ticks the application-dialing check box,
                                         ' which is asserted next.
                                         AddDialRule(f, "calc.exe", "Display", "Number")
                                         AddDialRule(f, "notepad.exe", "Edit", "Phone")
                                         Assert.True(CType(Find(f, "setDialApp"), CheckBox).Checked)
                                         Assert.Equal(2, grd.Rows.Count)

                                         ' Edit and Delete act on the grid's selection, so a
                                         ' single row is selected first. The box opens with that
                                         ' row's text box name, and column 4 shows it.
                                         SelectRow(grd, 1)
                                         WhenShown("frmDialRec", Sub(d)
                                                                   Assert.Equal("Phone", Find(d, "txtField").Text)
                                                                   Find(d, "txtField").Text = "Mobile"
                                                                   Click(d, "btnOK")
                                                                 End Sub)
                                         Click(f, "setDialAppEdit")
                                         Assert.Equal("Mobile", CStr(grd.Rows(1).Cells(4).Value))

                                         ' Deleting row 0 removes the first rule, so only the
                                         ' edited second rule may be saved.
                                         SelectRow(grd, 0)
                                         Click(f, "setDialAppDelete")
                                         Assert.Equal(1, grd.Rows.Count)
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Assert.Equal("1", CStr(xSaved.Value("User\Dialing\ApplicationOn")))
    Dim aRules As New List(Of dbPacket)
    ' Each rule is its own sub-packet under ApplicationTextboxes, holding Application, Form and
    ' Textbox.
    For Each xRule As dbPacket In xSaved.SubPacket("User\Dialing\ApplicationTextboxes").SubPackets
      aRules.Add(xRule)
    Next
    Assert.Single(aRules)
    Assert.Equal("notepad.exe", CStr(aRules(0).Value("Application")))
    Assert.Equal("Edit", CStr(aRules(0).Value("Form")))
    Assert.Equal("Mobile", CStr(aRules(0).Value("Textbox")))
  End Sub

  <Fact>
  Public Sub EventsAreAddedExportedAndImported()
    ' A fresh file name for each run, so the import cannot read back an earlier run's export.
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, Guid.NewGuid().ToString("N") & ".settings")
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         f.ItemClick("Events", Nothing)
                                         Dim grd As DataGridView = CType(Find(f, "grdEvents"), DataGridView)
                                         WhenShown("frmEvent", Sub(d)
                                                                 Dim cmbEvent As ComboBox = CType(Find(d, "cmbEvent"), ComboBox)
                                                                 ' The last entry in the event list is chosen. It is
                                                                 ' saved with Id Button and Category Custom.
                                                                 cmbEvent.SelectedIndex = cmbEvent.Items.Count - 1
                                                                 Find(d, "txtText").Text = "Open CRM"
                                                                 ' The %…% placeholder must be kept as typed through
                                                                 ' export, import and save.
                                                                 Find(d, "txtParams").Text = "http://127.0.0.1/crm?tel=%Call\CallerContact\Tel%"
                                                                 Click(d, "OK")
                                                               End Sub)
                                         Click(f, "setEventAdd")
                                         Assert.Equal(1, grd.Rows.Count)

                                         SelectRow(grd, 0)
                                         ' Registered before the click. The file dialog is modal,
                                         ' so the click does not return until the dialog is
                                         ' answered from WhenShown's timer.
                                         WhenFileDialog("events.settings", sFile)
                                         Click(f, "setEventExport")
                                         Assert.Contains("Open CRM", IO.File.ReadAllText(sFile))
                                         ' Deleting before the import proves that the row seen
                                         ' afterwards came from the file.
                                         Click(f, "setEventDelete")
                                         Assert.Equal(0, grd.Rows.Count)

                                         WhenFileDialog("events.settings", sFile)
                                         Click(f, "setEventImport")
                                         Assert.Equal(1, grd.Rows.Count)
                                         Assert.Equal("Open CRM", CStr(grd.Rows(0).Cells(4).Value))
                                         Click(f, "btnSave")
                                       End Sub).Packet
    ' The single event is saved as Event1 under User\Events\Applications.
    Dim xEvent As dbPacket = xSaved.SubPacket("User\Events\Applications\Event1")
    Assert.Equal("Button", CStr(xEvent.Value("Id")))
    Assert.Equal("Custom", CStr(xEvent.Value("Category")))
    Assert.Equal("Open CRM", CStr(xEvent.Value("Text")))
    Assert.Equal("http://127.0.0.1/crm?tel=%Call\CallerContact\Tel%", CStr(xEvent.Value("Parameters")))
  End Sub

  <Fact>
  Public Sub RecordingRuleIsDetectedEditedAndSaved()
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         f.ItemClick("Recording", Nothing)
                                         Dim grd As DataGridView = CType(Find(f, "grdRecording"), DataGridView)
                                         ' Drives the detect wizard: the third choice, then the
                                         ' application, form and caption, then two more Next
                                         ' clicks to finish it.
                                         WhenShown("frmRecDetect", Sub(d)
                                                                     CType(Find(d, "iniRadio3"), RadioButton).Checked = True
                                                                     Click(d, "btnNext")
                                                                     Find(d, "txtApp").Text = "payments.exe"
                                                                     Find(d, "txtForm").Text = "CardForm"
                                                                     Find(d, "txtCaption").Text = "Card number"
                                                                     Click(d, "btnNext")
                                                                     Click(d, "btnNext")
                                                                   End Sub)
                                         Click(f, "setRecAdd")
                                         ' Adding a recording rule turns on muting and enables the
                                         ' grid. Column 4 shows the caption.
                                         Assert.True(CType(Find(f, "setRecMute"), CheckBox).Checked)
                                         Assert.True(grd.Enabled)
                                         Assert.Equal("Card number", CStr(grd.Rows(0).Cells(4).Value))

                                         SelectRow(grd, 0)
                                         ' Recording rules are edited in the same frmDialRec box
                                         ' as dialing rules. The changed text is saved as the
                                         ' rule's Title.
                                         WhenShown("frmDialRec", Sub(d)
                                                                   Find(d, "txtField").Text = "Card no"
                                                                   Click(d, "btnOK")
                                                                 End Sub)
                                         Click(f, "setRecEdit")
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Assert.Equal("1", CStr(xSaved.Value("User\Recording\Mute")))
    Dim xApp As dbPacket = xSaved.SubPacket("User\Recording\Applications\Application1")
    ' The rule the wizard makes is of type Windows and is saved as Application1.
    Assert.Equal("Windows", CStr(xApp.Value("Type")))
    Assert.Equal("payments.exe", CStr(xApp.Value("Application")))
    Assert.Equal("CardForm", CStr(xApp.Value("Form")))
    Assert.Equal("Card no", CStr(xApp.Value("Title")))
  End Sub

  <Fact>
  Public Sub SocialEntryIsAddedWithTheAddinsOptionsAndEditedAgain()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "Social.xml")
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         ' The mode is set to CRM first. The page's type list is
                                         ' filled by an add-in scan that finishes later, so the
                                         ' test waits for more than the first entry.
                                         SelectId(Find(f, "cmbMode"), "CRM")
                                         f.ItemClick("Social Networking", Nothing)
                                         WaitFor(Function() CType(Find(f, "setAppType"), ComboBox).Items.Count > 1)
                                         WhenShown("frmSocial", Sub(d)
                                                                  Dim cmbType As ComboBox = CType(Find(d, "cmbType"), ComboBox)
                                                                  For i As Integer = 0 To cmbType.Items.Count - 1
                                                                    If cmbType.Items(i).ToString() = "Contacts file" Then cmbType.SelectedIndex = i
                                                                  Next
                                                                  Find(d, "txtFile").Text = sFile
                                                                  ' The type was chosen before the file was filled in,
                                                                  ' so the combo's selection-change handling is run
                                                                  ' again once the file is set.
                                                                  Invoke(cmbType, "OnSelectedIndexChanged", EventArgs.Empty)
                                                                  Find(d, "txtName").Text = "Friends"
                                                                  Click(d, "btnOK")
                                                                End Sub)
                                         Click(f, "setSocAdd")
                                         ' Column 1 of the grid holds the entry's name.
                                         Assert.Equal("Friends", CStr(CType(Find(f, "grdSocial"), DataGridView).Rows(0).Cells(1).Value))
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Dim xSocial As dbPacket = xSaved.SubPacket("Machine\Devices\Social")
    Assert.Equal("Friends", CStr(xSocial.Value("Name")))
    ' The add-in is saved by its ShortName, together with its own ContactsFile value.
    Assert.Equal("AddinContacts.ContactsFile", CStr(xSocial.Value("ShortName")))
    Assert.Equal(sFile, CStr(xSocial.Value("ContactsFile")))

    ' Reopened on the saved settings and edited through Edit on the selected row. The box shows
    ' the stored file.
    xSaved = RunDialog(Sub(f)
                         f.ItemClick("Social Networking", Nothing)
                         WaitFor(Function() CType(Find(f, "setAppType"), ComboBox).Items.Count > 1)
                         SelectRow(CType(Find(f, "grdSocial"), DataGridView), 0)
                         WhenShown("frmSocial", Sub(d)
                                                  Assert.Equal(sFile, Find(d, "txtFile").Text)
                                                  Find(d, "txtName").Text = "Friends and family"
                                                  Click(d, "btnOK")
                                                End Sub)
                         Click(f, "setSocEdit")
                         Click(f, "btnSave")
                       End Sub, xSaved).Packet
    Assert.Equal("Friends and family", CStr(xSaved.Value("Machine\Devices\Social\Name")))
    Assert.Equal(sFile, CStr(xSaved.Value("Machine\Devices\Social\ContactsFile")))
    ' The Id must stay the same, so the edit replaces the entry rather than adding a second one.
    Assert.Equal(CStr(xSocial.Value("Id")), CStr(xSaved.Value("Machine\Devices\Social\Id")))
  End Sub

  <Fact>
  Public Sub CrmIntegrationIsAddedWithTheAddinAndShownAgain()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "Crm.xml")
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         SelectId(Find(f, "cmbMode"), "CRM")
                                         ' ChooseAddin fills the "(Add new)" CRM page. The Enable
                                         ' click is what turns it into an integration.
                                         ChooseAddin(f, sFile)
                                         Find(f, "setAppName").Text = "Practice contacts"
                                         Click(f, "setAppEnable")
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Dim xCrm As dbPacket = xSaved.SubPacket("Machine\Devices\CRM")
    Assert.Equal("Practice contacts", CStr(xCrm.Value("Name")))
    Assert.Equal("AddinContacts.ContactsFile", CStr(xCrm.Value("ShortName")))
    ' The saved integration records which add-in file provides it (Filename) as well as the type
    ' (ShortName).
    Assert.Equal("addinContacts.dll", CStr(xCrm.Value("Filename")))
    Assert.Equal(sFile, CStr(xCrm.Value("ContactsFile")))
    Assert.Equal("0", CStr(xCrm.Value("Disabled")))

    RunDialog(Sub(f)
                ' Each integration gets a section item tagged "CRM:" plus its upper-cased Id,
                ' showing its name.
                Dim itm As ctlItem = NavItem(f, "CRM:" & UCase(CStr(xCrm.Value("Id"))))
                Assert.Equal("Practice contacts", itm.Text)
                f.ItemClick(CStr(itm.Tag), itm)
                ' The page loads its settings after the click, so the test waits for the file box
                ' before checking it. Delete is shown only for an integration that already exists.
                WaitFor(Function() Find(f, "txtFile").Text = sFile)
                Assert.Equal(sFile, Find(f, "txtFile").Text)
                Assert.Equal("Practice contacts", Find(f, "setAppName").Text)
                Assert.True(Find(f, "btnDelete").Visible)
              End Sub, xSaved)
  End Sub

  <Fact>
  Public Sub VersionsPageListsTheProgramFilesWithTheirVersions()
    RunDialog(Sub(f)
                f.ItemClick("Versions", Nothing)
                Dim aFiles As New List(Of String)
                For Each r As DataGridViewRow In CType(Find(f, "verGrid"), DataGridView).Rows
                  ' Cells 1 and 2 are a file's name and its version.
                  aFiles.Add(r.Cells(1).Value & " " & r.Cells(2).Value)
                Next
                ' The program's own row must carry the same version as the page's version label.
                Assert.Contains("FenviLor.exe " & Find(f, "lVersion").Text, aFiles)
                Assert.Contains(aFiles, Function(s) s.StartsWith("UCClient.dll "))
                Assert.Contains(aFiles, Function(s) s.StartsWith("addinContacts.dll "))
              End Sub)
  End Sub

  <Fact>
  Public Sub LogPageListsTheDevicesAndTheirLogWhileLoggingIsOn()
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         ' Logging is turned on before the Log page is opened, so
                                         ' the page fills its grids.
                                         CType(Find(f, "logEnabled"), CheckBox).Checked = True
                                         f.ItemClick("Log", Nothing)
                                         Dim grdDevices As DataGridView = CType(Find(f, "logDevices"), DataGridView)
                                         Assert.Equal("Anna Berg", CStr(grdDevices.Rows(0).Cells(1).Value))
                                         ' The device grid's first row is the signed-in user, with
                                         ' the device's current state in column 3. Column 2 of the
                                         ' log names the same user.
                                         Assert.Equal(gDevice.State, CStr(grdDevices.Rows(0).Cells(3).Value))
                                         Dim grdLog As DataGridView = CType(Find(f, "logGrid"), DataGridView)
                                         Assert.True(grdLog.Rows.Count > 0)
                                         Assert.Equal("Anna Berg", CStr(grdLog.Rows(0).Cells(2).Value))
                                         Click(f, "btnSave")
                                       End Sub).Packet
    Assert.Equal("1", CStr(xSaved.Value("Machine\Logging\Enabled")))
  End Sub

  <Fact>
  Public Sub TheLanguageChosenOnTheInterfacePageIsUsedOnceSaved()
    Try
      RunSettings(Sub(f)
                    f.ItemClick("Interface", Nothing)
                    ' The language box's Ids are language names. Saving "de" makes the running
                    ' translator use that culture.
                    SelectId(Find(f, "cmbLanguage"), "de")
                    Click(f, "btnSave")
                  End Sub)
      ' The long date starts with the German weekday, showing that gTranslate was replaced with
      ' the new language's words once the settings were saved.
      Assert.StartsWith("Freitag", gTranslate.TranslateDateTime(#1/5/2024#, True))
      ' The tray menu is rebuilt in the new language (Recent is its second item).
      Assert.Equal("Zuletzt", CType(Mem(gTrayMenu, "mnuTray"), ContextMenuStrip).Items(1).Text)
    Finally
      RunSettings(Sub(f)
                    f.ItemClick("Interface", Nothing)
                    ' An empty Id makes the translator fall back to the session's language. It is
                    ' restored in Finally so later tests read the usual words.
                    SelectId(Find(f, "cmbLanguage"), "")
                    Click(f, "btnSave")
                  End Sub)
    End Try
  End Sub

  <Fact>
  Public Sub ACrmIntegrationSavedInSettingsIsLinkedOnceEvenWhenItsBookFailsToLoad()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "Missing.xml")
    ' The current mode is remembered so the cleanup can put it back.
    Dim sMode As String = ""
    RunSettings(Sub(f)
                  sMode = SelectedId(Find(f, "cmbMode"))
                  SelectId(Find(f, "cmbMode"), "CRM")
                  ' The contacts file never exists, so loading the integration's book fails.
                  ChooseAddin(f, sFile)
                  Click(f, "setAppEnable")
                  Click(f, "btnSave")
                End Sub)
    ' The Id the integration was saved under, read back from the settings the start saved.
    Dim sId As String = CStr(xCombinedSettings.Value(gDeviceMode & "\Devices\CRM\Id"))
    Try
      ' A second save with nothing changed must link the integration again without adding it
      ' twice. Its one account stays, marked FAILED.
      RunSettings(Sub(f) Click(f, "btnSave"))
      Assert.Equal("FAILED", gAccounts.Find(Function(o) o.Id = sId).State)
      Assert.Single(gAccounts.FindAll(Function(o) o.Id = sId))
    Finally
      RunSettings(Sub(f)
                    SelectId(Find(f, "cmbMode"), sMode)
                    ' The integration's own page is opened and deleted, so later tests do not meet
                    ' a failing account.
                    f.ItemClick("CRM:" & sId, NavItem(f, "CRM:" & sId))
                    WaitFor(Function() Find(f, "btnDelete").Visible)
                    Click(f, "btnDelete")
                    Click(f, "btnSave")
                  End Sub)
    End Try
  End Sub

  <Fact>
  Public Sub ClearHistoryAClickOnTheAddinTypeAndAClearedSoundMuteAreJoined()
    Dim sRecent As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), gAppName, "Recent.xml")
    IO.File.WriteAllText(sRecent, "<Recent><Contact><Tel>299</Tel></Contact></Recent>")
    xCombinedSettings.Value("User\Interface\SoundMute") = "1"
    IO.File.WriteAllText(IO.Path.Combine(Fixture.Folder, "mute.tmp"), "<Call><From>01632960141</From><Name>Mute</Name></Call>")
    IO.File.Move(IO.Path.Combine(Fixture.Folder, "mute.tmp"), IO.Path.Combine(Fixture.DropFolder, "mute.xml"))
    Try
      Assert.True(WaitFor(Function() Win32.SystemMuted), "not muted while ringing")
      RunDialog(Sub(f)
                  f.btnClearHistory = New Button
                  Invoke(f.btnClearHistory, "OnClick", EventArgs.Empty)
                  Assert.DoesNotContain("299", IO.File.ReadAllText(sRecent))
                  ChooseAddin(f, IO.Path.Combine(Fixture.Folder, "Crm.xml"))
                  Invoke(Find(f, "setAppType"), "OnClick", EventArgs.Empty)
                  Assert.Equal(IO.Path.Combine(Fixture.Folder, "Crm.xml"), Find(f, "txtFile").Text)
                  CType(Find(f, "setSoundMute"), CheckBox).Checked = False
                  Assert.False(Win32.SystemMuted, "the sound stayed muted")
                End Sub)
    Finally
      CType(gDevice, UCClient.Interfaces.IDeviceTelephony).Hangup("*")
      WaitFor(Function() gDevice.State = "ONHOOK")
      xCombinedSettings.Value("User\Interface\SoundMute") = ""
    End Try
  End Sub

  '--- the rules they rest on

  <Fact>
  Public Sub SavingKeepsCrmIntegrationsWhosePageWasNeverOpened()
    ' Clone("") gives a copy, so the changes below never reach the running settings.
    Dim xSettings As dbPacket = xCombinedSettings.Clone("")
    xSettings.Value("Machine\Mode") = "CRM"
    ' An integration that exists only in the settings; its page is never opened in the dialog.
    xSettings.SubPacket("Machine\Devices", True).Append(New dbPacket("CRM", "Id=KEEP1,Name=Kept book,ShortName=AddinContacts.ContactsFile,Filename=addinContacts.dll,ContactsFile=/tmp/kept.xml,Disabled=0"))
    ' Save alone must keep it as it was given.
    Dim xSaved As dbPacket = RunDialog(Sub(f) Click(f, "btnSave"), xSettings).Packet
    Assert.Equal("Kept book", CStr(xSaved.Value("Machine\Devices\CRM\Name")))
    Assert.Equal("/tmp/kept.xml", CStr(xSaved.Value("Machine\Devices\CRM\ContactsFile")))
  End Sub

  <Fact>
  Public Sub DeletedCrmIntegrationIsNotWrittenBackByTheNextPageOrBySave()
    Dim xSettings As dbPacket = xCombinedSettings.Clone("")
    xSettings.SubPacket("Machine\Devices", True).Append(New dbPacket("CRM", "Id=GONE1,Name=Old book,ShortName=AddinContacts.ContactsFile,Filename=addinContacts.dll,ContactsFile=/tmp/old.xml,Disabled=0"))
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         ' Deleting must remove the section item at once.
                                         f.ItemClick("CRM:GONE1", NavItem(f, "CRM:GONE1"))
                                         WaitFor(Function() Find(f, "btnDelete").Visible)
                                         Click(f, "btnDelete")
                                         Assert.Null(NavItem(f, "CRM:GONE1", False))
                                         ' Leaving the page and opening the "(Add new)" page must
                                         ' not write the deleted integration back, and neither
                                         ' must Save.
                                         f.ItemClick("Telephony", Nothing)
                                         f.ItemClick("CRM:", Nothing)
                                         Click(f, "btnSave")
                                       End Sub, xSettings).Packet
    Assert.False(xSaved.SubPacket("Machine\Devices\CRM").Valid)
  End Sub

  <Fact>
  Public Sub CrmIntegrationSetWhileItsSectionIsCollapsedIsShownInTheSection()
    RunDialog(Sub(f)
                SelectId(Find(f, "cmbMode"), "CRM")
                ChooseAddin(f, IO.Path.Combine(Fixture.Folder, "Crm.xml"))
                Find(f, "setAppName").Text = "Folded book"
                ' Clicking the section's panel collapses it before the integration is enabled.
                Dim sec As ctlSection = CType(Mem(f, "m_secCrm"), ctlSection)
                sec.Panel_Click(sec, EventArgs.Empty)
                Click(f, "setAppEnable")
                ' pnlCRM's Tag holds the new integration's Id. Its item must be visible even
                ' though it was added while the section was collapsed.
                Assert.True(NavItem(f, "CRM:" & CStr(Find(f, "pnlCRM").Tag)).Visible)
              End Sub)
  End Sub

  <Fact>
  Public Sub DeviceOfABrandedTypeIsLookedUpUnderTheSavedDeviceMode()
    Dim xSettings As dbPacket = xCombinedSettings.Clone("")
    xSettings.Value("Machine\DeviceMode") = "USER"
    ' The branding is shared by the whole program, so the old one is kept and put back in Finally.
    Dim oBranding As UCClient.Interfaces.IBranding = libBranding.Branding
    Dim oDeviceBranding As New TestBranding
    ' The branding names a device type of its own.
    oDeviceBranding.Texts("Device") = "devOther"
    libBranding.Branding = oDeviceBranding
    Try
      Dim xSaved As dbPacket = RunDialog(Sub(f) Click(f, "btnSave"), xSettings).Packet
      ' With DeviceMode USER, that device's settings must be looked up under USER, never at a
      ' top-level Devices branch.
      Assert.False(xSaved.SubPacket("Devices").Valid, "the device's settings were looked up outside USER and MACHINE")
    Finally
      libBranding.Branding = oBranding
    End Try
  End Sub

  <Fact>
  Public Sub VersionsGridDoesNotGrowOnEachVisit()
    RunDialog(Sub(f)
                Dim grd As DataGridView = CType(Find(f, "verGrid"), DataGridView)
                f.ItemClick("Versions", Nothing)
                ' The row count after the first visit. Another page and a second visit must not
                ' add rows.
                Dim nRows As Integer = grd.Rows.Count
                Assert.True(nRows > 0)
                f.ItemClick("Log", Nothing)
                f.ItemClick("Versions", Nothing)
                Assert.Equal(nRows, grd.Rows.Count)
              End Sub)
  End Sub

  <Fact>
  Public Sub FirstRunSelectsTheFirstCallActionAndTheDefaultSkinAndKeepsThemOnSave()
    Dim xSaved As dbPacket = RunDialog(Sub(f)
                                         Assert.Equal("Noaction", SelectedId(Find(f, "setRingingAction")))
                                         Assert.Equal("BRANDED", SelectedId(Find(f, "cmbBranding")))
                                         Click(f, "btnSave")
                                       End Sub, New dbPacket("Settings")).Packet
    Assert.Equal("Noaction", CStr(xSaved.Value("User\Interface\RingingAction")))
    Assert.Equal("BRANDED", CStr(xSaved.Value("User\Interface\Branding")))
    RunDialog(Sub(f) Assert.Equal("BRANDED", SelectedId(Find(f, "cmbBranding"))), xSaved)
  End Sub

  '--- helpers

  Private Shared Sub AddDialRule(ByVal f As frmConfig, ByVal sApp As String, ByVal sForm As String, ByVal sTextbox As String)
    ' Registered before the click, because frmDialRec is modal and the click returns only after it
    ' closes.
    WhenShown("frmDialRec", Sub(d)
                              Find(d, "txtApp").Text = sApp
                              Find(d, "txtForm").Text = sForm
                              Find(d, "txtField").Text = sTextbox
                              Click(d, "btnOK")
                            End Sub)
    Click(f, "setDialAppAdd")
  End Sub

  Private Shared Sub SelectRow(ByVal grd As DataGridView, ByVal nRow As Integer)
    ' Cleared first so that Edit and Delete, which act on the selection, see only this row.
    grd.ClearSelection()
    grd.Rows(nRow).Selected = True
  End Sub

End Class

''' <summary>
''' Drives the settings dialog as the start opens it: RunDialog calls frmConfig.AttemptConfigure on
''' a copy of the settings as the start's Configure does; RunSettings runs the tray's Settings
''' action itself, whose result the start saves. WhenShown answers the boxes the dialog opens.
''' </summary>
Public Module ConfigDialog

  ''' <summary>
  ''' The first failure from a script. Scripts run in a timer tick inside the dialog's message loop,
  ''' so an exception there would not reach the test. It is kept here and thrown after the dialog
  ''' returns.
  ''' </summary>
  Private m_Failed As Exception

  ''' <summary>The dialog on a copy of xSettings (default the running program's settings), with the
  ''' script run once it is shown; what AttemptConfigure returns (Nothing when it was not saved).</summary>
  Public Function RunDialog(ByVal fScript As Action(Of frmConfig), Optional ByVal xSettings As dbPacket = Nothing) As dbResult
    Dim f As New frmConfig
    ' Registered before AttemptConfigure, which shows the dialog modally and returns only once it
    ' is closed.
    WhenShown("frmConfig", Sub(fShown) fScript(CType(fShown, frmConfig)))
    ' A clone, so nothing the dialog does touches the settings it was given.
    Dim xResult As dbResult = f.AttemptConfigure("", If(xSettings, xCombinedSettings).Clone(""))
    ' Rethrows any failure from the script once the dialog has closed.
    ThrowIfFailed()
    Return xResult
  End Function

  Public Sub RunSettings(ByVal fScript As Action(Of frmConfig))
    WhenShown("frmConfig", Sub(fShown) fScript(CType(fShown, frmConfig)))
    ' The start's Settings action opens the dialog and saves what it returns.
    Common.RunAction("Settings", Nothing)
    ThrowIfFailed()
  End Sub

  ''' <summary>Once a form of this name (or type name) is shown, e.g. by the click that follows,
  ''' runs the script on it and then closes it if it is still open.</summary>
  Public Sub WhenShown(ByVal sName As String, ByVal fScript As Action(Of Form))
    ' Matches either the form's Name or its type name.
    WhenShown(Function(fOpen) fOpen.Name = sName OrElse fOpen.GetType().Name = sName, sName, fScript)
  End Sub

  ''' <summary>Answers the next file dialog (the one whose file name box shows sDefault) with sFile.</summary>
  Public Sub WhenFileDialog(ByVal sDefault As String, ByVal sFile As String)
    ' A file dialog is recognised by a combo or text box that shows the default file name. That
    ' box is given the path, and the dialog's accept button confirms it.
    WhenShown(Function(fOpen) FindText(fOpen, sDefault) IsNot Nothing, "file dialog",
              Sub(d)
                FindText(d, sDefault).Text = sFile
                CType(d.AcceptButton, Button).PerformClick()
              End Sub)
  End Sub

  Private Sub WhenShown(ByVal fIs As Func(Of Form, Boolean), ByVal sWhat As String, ByVal fScript As Action(Of Form))
    ' A Windows Forms timer ticks on the UI thread, so it keeps ticking inside modal message loops
    ' and can reach forms opened by the click that follows.
    Dim tmWait As New Timer With {.Interval = 100}
    Dim tGiveUp As Date = Now.AddSeconds(10)
    AddHandler tmWait.Tick, Sub()
                              Dim fShown As Form = Nothing
                              For Each fOpen As Form In Application.OpenForms
                                ' When several forms match, the last visible one in the open-forms
                                ' list is used.
                                If fOpen.Visible AndAlso fIs(fOpen) Then fShown = fOpen
                              Next
                              ' Keeps polling every 100 ms for up to 10 seconds. After that, the
                              ' Assert below records that nothing was shown.
                              If fShown Is Nothing AndAlso Now < tGiveUp Then Return
                              ' Disposed before the script runs, so a modal box the script opens
                              ' does not let this timer fire a second time.
                              tmWait.Dispose()
                              Try
                                Assert.True(fShown IsNot Nothing, "no " & sWhat & " was shown")
                                fScript(fShown)
                              Catch ex As Exception
                                ' Only the first failure is kept, since later ones usually follow
                                ' from it.
                                If m_Failed Is Nothing Then m_Failed = ex
                              End Try
                              ' Closing the form ends its modal loop, so the call that showed it
                              ' returns even when the script did not close it.
                              If fShown IsNot Nothing AndAlso fShown.Visible Then fShown.Close()
                            End Sub
    tmWait.Start()
  End Sub

  Private Sub ThrowIfFailed()
    Dim ex As Exception = m_Failed
    ' Cleared before throwing, so a failure is never reported a second time by a later test. The
    ' original exception is kept as the inner one.
    m_Failed = Nothing
    If ex IsNot Nothing Then Throw New Exception(ex.Message, ex)
  End Sub

  Private Function FindText(ByVal ctl As Control, ByVal sText As String) As Control
    For Each c As Control In ctl.Controls
      ' Searches depth-first through nested containers, returning the first combo or text box
      ' whose text matches exactly.
      If (TypeOf c Is ComboBox OrElse TypeOf c Is TextBox) AndAlso c.Text = sText Then Return c
      Dim cFound As Control = FindText(c, sText)
      If cFound IsNot Nothing Then Return cFound
    Next
    Return Nothing
  End Function

  ''' <summary>Clicks a button as the user does: only a shown, enabled button.</summary>
  Public Sub Click(ByVal f As Form, ByVal sName As String)
    Dim btn As Button = CType(Find(f, sName), Button)
    ' Visible is false while any parent is hidden, so the button's page must be the one shown.
    Assert.True(btn.Visible AndAlso btn.Enabled, sName & " cannot be clicked")
    btn.PerformClick()
  End Sub

  ''' <summary>The section list's item with this tag (Nothing, when not bMust, if there is none).</summary>
  Public Function NavItem(ByVal f As frmConfig, ByVal sTag As String, Optional ByVal bMust As Boolean = True) As ctlItem
    ' Searches the whole section list, nested sections included.
    Dim itmFound As ctlItem = FindItem(Find(f, "NavPanel"), sTag)
    If bMust Then Assert.True(itmFound IsNot Nothing, "no section item " & sTag)
    Return itmFound
  End Function

  Private Function FindItem(ByVal ctl As Control, ByVal sTag As String) As ctlItem
    For Each c As Control In ctl.Controls
      If TypeOf c Is ctlItem AndAlso CStr(c.Tag) = sTag Then Return CType(c, ctlItem)
      Dim itm As ctlItem = FindItem(c, sTag)
      If itm IsNot Nothing Then Return itm
    Next
    Return Nothing
  End Function

  Public Sub SelectId(ByVal cmb As ComboBox, ByVal sId As String)
    For i As Integer = 0 To cmb.Items.Count - 1
      ' The items are packets compared by Id. With duplicate Ids the last match wins, and when
      ' none matches the selection stays as it was, so the Assert fails unless it already had that
      ' Id.
      If CStr(CType(cmb.Items(i), dbPacket).Id) = sId Then cmb.SelectedIndex = i
    Next
    Assert.Equal(sId, SelectedId(cmb))
  End Sub

  Public Function SelectedId(ByVal cmb As ComboBox) As String
    ' An empty selection reads as "", the same as an entry whose Id is empty.
    If cmb.SelectedItem Is Nothing Then Return ""
    Return CStr(CType(cmb.SelectedItem, dbPacket).Id)
  End Function

  ''' <summary>The CRM page's "(Add new)" entry with the contacts add-in chosen and its file set.</summary>
  Public Sub ChooseAddin(ByVal f As frmConfig, ByVal sFile As String)
    ' "CRM:" with no Id is the "(Add new)" page.
    f.ItemClick("CRM:", Nothing)
    Dim cmbType As ComboBox = CType(Find(f, "setAppType"), ComboBox)
    ' The type list is filled by an add-in scan that finishes after the click, so the test waits
    ' until it holds more than its first entry.
    WaitFor(Function() cmbType.Items.Count > 1)
    For i As Integer = 1 To cmbType.Items.Count - 1
      If cmbType.Items(i).ToString() = "Contacts file" Then cmbType.SelectedIndex = i
    Next
    ' Only a later entry counts. If the add-in is not listed, the index stays at or below 0 and
    ' the test fails here.
    Assert.True(cmbType.SelectedIndex > 0, "the add-in scan did not list the contacts add-in")
    Find(f, "txtFile").Text = sFile
  End Sub

End Module
