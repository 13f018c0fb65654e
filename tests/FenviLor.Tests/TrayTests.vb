''' <summary>
''' The tray: TrayMenu, frmPreview, frmDial and frmDigits as the start joins
''' them, signed in as anna (extension 201) on the stand-in switch. Outside calls and messages come
''' in as files dropped in the device's drop folder; each test uses its own numbers and leaves the
''' line idle.
''' </summary>
Public Class TrayTests

  ''' <summary>
  ''' Covers instance and static, public and non-public members, so reflection reaches the protected
  ''' OnClick-style methods and the private fields Win32.SystemMuted and Common.m_Player.
  ''' </summary>
  Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

  Public Sub New()
    ' xUnit builds a new instance for each test, so every test starts signed in.
    Fixture.SignIn()
  End Sub

  '--- helpers

  Private Shared ReadOnly Property Phone As UCClient.Interfaces.IDeviceTelephony
    Get
      ' Same cast as gDevice to IDeviceTelephony; it throws if the device has no telephony.
      Return CType(gDevice, UCClient.Interfaces.IDeviceTelephony)
    End Get
  End Property

  ' An outside event played by the stand-in switch.
  Private Shared Sub Drop(ByVal sXml As String)
    ' The GUID name keeps drops from colliding. The content is written under .tmp and only renamed
    ' to .xml once complete.
    Dim sFile As String = IO.Path.Combine(Fixture.DropFolder, Guid.NewGuid().ToString("N"))
    IO.File.WriteAllText(sFile & ".tmp", sXml)
    IO.File.Move(sFile & ".tmp", sFile & ".xml")
  End Sub

  ' The line's call with this remote number, once it is there (Nothing if it never comes).
  Private Shared Function CallWith(ByVal sTel As String, Optional ByVal sState As String = "") As dbPacket
    Dim xFound As dbPacket = Nothing
    ' xFound is reset at the start of each poll, so a match from an earlier poll that has since
    ' gone is not returned. An empty sState matches any state, and the last matching connection
    ' wins; if WaitFor gives up, Nothing is returned.
    WaitFor(Function()
              xFound = Nothing
              For Each xConn As dbPacket In CType(Phone.GetProperty("Connections"), dbPacket).SubPackets
                If xConn.Value("RemoteTel") = sTel AndAlso (sState = "" OrElse xConn.Value("State") = sState) Then xFound = xConn
              Next
              Return xFound IsNot Nothing
            End Function)
    Return xFound
  End Function

  Private Shared Function Ring(ByVal sFrom As String, ByVal sName As String) As dbPacket
    Drop("<Call><From>" & sFrom & "</From><Name>" & sName & "</Name></Call>")
    ' Waits for the new connection from sFrom to be in RINGING, and fails the test at once if it
    ' never gets there.
    Dim xCall As dbPacket = CallWith(sFrom, "RINGING")
    Assert.True(xCall IsNot Nothing, "the dropped call did not ring")
    Return xCall
  End Function

  ' Hangs up this line's calls and ben's (a transfer or conference leaves ben on the line).
  Private Shared Sub HangupAll()
    ' Every connection is hung up by its own id. The dropped Hangup for 202 also ends ben's side,
    ' left over from a transfer or conference.
    For Each xConn As dbPacket In CType(Phone.GetProperty("Connections"), dbPacket).SubPackets
      Phone.Hangup(xConn.Id)
    Next
    Drop("<Hangup><Extension>202</Extension></Hangup>")
    WaitFor(Function() gDevice.State = "ONHOOK")
    ' After ONHOOK, further pumping lets late updates from the hangups run before the next test
    ' starts.
    Fixture.Pump(1200)
  End Sub

  ' The open preview of a call or message id (frmPreview keeps the id in its Tag).
  Private Shared Function Preview(ByVal sId As String) As Form
    Dim fFound As Form = Nothing
    WaitFor(Function()
              For Each f As Form In Application.OpenForms
                ' Matches by type name and Tag. Disposed previews are skipped so a closed preview
                ' with the same id is not returned.
                If f.GetType().Name = "frmPreview" AndAlso Not f.IsDisposed AndAlso CStr(f.Tag) = sId Then fFound = f
              Next
              Return fFound IsNot Nothing
            End Function)
    Return fFound
  End Function

  ' The preview's visible action button whose action starts with sAction.
  Private Shared Function Button(ByVal f As Object, ByVal sAction As String) As Button
    Dim bFound As Button = Nothing
    WaitFor(Function()
              For i As Integer = 1 To 8
                ' f is an Object, so btnActions is resolved by late binding; the indexes 1 to 8
                ' assume the preview has eight action buttons.
                Dim b As Button = f.btnActions(i)
                ' Tags are compared by prefix and case-insensitively, so "Answer(" matches
                ' "Answer(ConnectionId=...)". Only visible buttons count, and the last match wins.
                If b.Visible AndAlso CStr(b.Tag).StartsWith(sAction, StringComparison.OrdinalIgnoreCase) Then bFound = b
              Next
              Return bFound IsNot Nothing
            End Function)
    Assert.True(bFound IsNot Nothing, "no " & sAction & " button")
    Return bFound
  End Function

  Private Shared Function Child(ByVal f As Control, ByVal sName As String) As Control
    ' The search includes nested children; indexing with (0) throws if no control has that name.
    Return f.Controls.Find(sName, True)(0)
  End Function

  ' Raises an object's own event the way user input does (OnClick, OnMouseClick, ...).
  Private Shared Sub Fire(ByVal o As Object, ByVal sMethod As String, ByVal e As EventArgs)
    ' GetMethod selects the overload by the exact type of e, so passing a MouseEventArgs picks
    ' OnMouseClick(MouseEventArgs). Invoking the protected method raises the event as user input
    ' would.
    o.GetType().GetMethod(sMethod, Flags, Nothing, New Type() {e.GetType()}, Nothing).Invoke(o, New Object() {e})
  End Sub

  ' What the program reported through DealError while f ran.
  Private Shared Function Reported(ByVal f As Action) As String
    Dim w As New IO.StringWriter
    Dim wOld As IO.TextWriter = Console.Error
    ' Console.Error is restored in Finally even when f throws, so later tests do not write into
    ' this StringWriter.
    Console.SetError(w)
    Try
      f()
    Finally
      Console.SetError(wOld)
    End Try
    Return w.ToString()
  End Function

  ' The actions the tray raises to its host while f runs.
  Private Shared Function Raised(ByVal f As Action) As List(Of String)
    Dim lActions As New List(Of String)
    ' Only the action strings are recorded. The handler is removed in Finally so it does not
    ' collect actions from later tests.
    Dim h As TrayMenu.DoActionEventHandler = Sub(sAction, xValues) lActions.Add(sAction)
    AddHandler gTrayMenu.DoAction, h
    Try
      f()
    Finally
      RemoveHandler gTrayMenu.DoAction, h
    End Try
    Return lActions
  End Function

  Private Shared Function Menu() As ContextMenuStrip
    Dim mnu As ContextMenuStrip = gTrayMenu.TrayIcon.ContextMenuStrip
    ' Showing the menu at a fixed point makes it build and lay out its items as when the user
    ' opens it; callers close it afterwards.
    mnu.Show(New Drawing.Point(300, 300))
    Return mnu
  End Function

  Private Shared Function MenuItem(ByVal mnu As ContextMenuStrip, ByVal sType As String) As ToolStripItem
    For Each tsi As ToolStripItem In mnu.Items
      ' The item's Type is upper-cased before comparing, so sType must be given in upper case.
      ' CType throws if an item's Tag is not a dbPacket, and Nothing is returned when nothing
      ' matches.
      If UCase(CType(tsi.Tag, dbPacket).Value("Type")) = sType Then Return tsi
    Next
    Return Nothing
  End Function

  Private Shared Function IconColour() As Drawing.Color
    Using bmp As Drawing.Bitmap = gTrayMenu.TrayIcon.Icon.ToBitmap()
      ' Samples the centre pixel of the current icon; Using disposes the temporary bitmap.
      Return bmp.GetPixel(bmp.Width \ 2, bmp.Height \ 2)
    End Using
  End Function

  Private Shared Sub CloseForms(ByVal sText As String)
    ' The forms are collected first because closing a form changes Application.OpenForms while it
    ' is being enumerated.
    Dim lForms As New List(Of Form)
    For Each f As Form In Application.OpenForms
      If f.Text = sText Then lForms.Add(f)
    Next
    For Each f As Form In lForms
      f.Close()
    Next
  End Sub

  '--- the line state on the icon

  <Fact>
  Public Sub J1_TheIconShowsTheLineAndBlinksRedWhileRinging()
    Try
      Ring("01632960101", "Icon")
      Assert.True(WaitFor(Function() gTrayMenu.TrayIcon.Text = "FenviLor: Ringing"))
      Dim bRed As Boolean = False, bClear As Boolean = False
      ' The icon must be seen both strongly red (A > 200, R > 200, G < 100) and nearly transparent
      ' (A < 50) within 2500 ms; seeing both shows it blinks rather than staying red.
      WaitFor(Function()
                Dim c As Drawing.Color = IconColour()
                If c.A > 200 AndAlso c.R > 200 AndAlso c.G < 100 Then bRed = True
                If c.A < 50 Then bClear = True
                Return bRed AndAlso bClear
              End Function, 2500)
      Assert.True(bRed, "never red while ringing")
      Assert.True(bClear, "never blinked while ringing")
    Finally
      HangupAll()
    End Try
    ' After HangupAll the tooltip must read Onhook, and the centre pixel must be green (G > 150, R
    ' < 150).
    Assert.Equal("FenviLor: Onhook", gTrayMenu.TrayIcon.Text)
    Dim cIdle As Drawing.Color = IconColour()
    Assert.True(cIdle.G > 150 AndAlso cIdle.R < 150, "not green when idle")
  End Sub

  '--- the menu

  <Fact>
  Public Sub J2_TheMenuComesFromThePacketHidesItemsByPolicyAndRaisesTheirActions()
    ' Three items: one whose policy the session has (OtherHistory), one whose policy it lacks, and
    ' one with no policy.
    Dim xMenu As dbPacket = UCDatabase.StringToPacket("<Menu>" &
      "<Item><Type>COMMAND</Type><Text>Kept</Text><Policy>OtherHistory</Policy><Action>Probe(1)</Action></Item>" &
      "<Item><Type>COMMAND</Type><Text>Hidden</Text><Policy>NoSuchPolicy</Policy><Action>Probe(2)</Action></Item>" &
      "<Item><Type>COMMAND</Type><Text>Plain</Text><Action>Probe(3)</Action></Item></Menu>")
    Try
      gTrayMenu.Initialize("FenviLor", xMenu)
      Dim mnu As ContextMenuStrip = Menu()
      ' The hidden item stays in the collection with Available False, so all three are counted.
      Assert.Equal(3, mnu.Items.Count)
      Assert.True(mnu.Items(0).Available)
      Assert.False(mnu.Items(1).Available)
      Assert.True(mnu.Items(2).Available)
      Assert.Equal(New String() {"Probe(3)"}, Raised(Sub() mnu.Items(2).PerformClick()).ToArray())
      mnu.Close()
    Finally
      ' Finally reloads the program's own Menu.xml, found beside the TrayMenu assembly through its
      ' CodeBase path, together with gDevice, so later tests see the normal menu.
      gTrayMenu.Initialize("FenviLor", UCDatabase.StringToPacket(IO.File.ReadAllText(IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(TrayMenu).Assembly.CodeBase).LocalPath), "Menu.xml"))), gDevice)
    End Try
  End Sub

  <Fact>
  Public Sub J2_ARightClickOnTheIconOnlyOpensTheMenu()
    ' Mono's NotifyIcon raises Click and then MouseClick for either button.
    Dim lRight As List(Of String) = Raised(Sub()
                                             Fire(gTrayMenu.TrayIcon, "OnClick", EventArgs.Empty)
                                             Fire(gTrayMenu.TrayIcon, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0))
                                           End Sub)
    ' A right click raises no action, even though Click arrives first for it too.
    Assert.Empty(lRight)
    Dim lLeft As List(Of String) = Raised(Sub()
                                            Fire(gTrayMenu.TrayIcon, "OnClick", EventArgs.Empty)
                                            Fire(gTrayMenu.TrayIcon, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                                          End Sub)
    ' For the left button, Click and MouseClick together raise exactly one "Click" action.
    Assert.Equal(New String() {"Click"}, lLeft.ToArray())
    ' The left click opens the Presence window; it is closed so it does not stay open during other
    ' tests.
    CloseForms("Presence")
  End Sub

  '--- dialing from the tray

  <Fact>
  Public Sub J3_ANumberTypedInTheMenuDialsAndRecentDialsItAgain()
    Try
      Dim mnu As ContextMenuStrip = Menu()
      ' The MAKECALL item is the menu's text box, found by the Type in its Tag packet.
      Dim tb As ToolStripTextBox = MenuItem(mnu, "MAKECALL")
      ' A click in the box selects the placeholder, so typing replaces it.
      Fire(tb.TextBox, "OnClick", EventArgs.Empty)
      ' After the click, the whole placeholder text is selected.
      Assert.Equal(Len(tb.TextBox.Text), tb.TextBox.SelectionLength)
      tb.TextBox.SelectedText = "202"
      ' Under Mono the open menu takes Enter from the box and clicks the item instead.
      tb.PerformClick()
      Dim xCall As dbPacket = CallWith("202")
      Assert.True(xCall IsNot Nothing, "the typed number was not dialed")
      Phone.Hangup(xCall.Id)
      Assert.True(WaitFor(Function() gDevice.State = "ONHOOK"))

      ' Dialing stores the number in Recent.xml under ApplicationData and the program's name, as a
      ' Tel element.
      Dim sRecent As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), gAppName, "Recent.xml")
      Assert.Contains("<Tel>202</Tel>", IO.File.ReadAllText(sRecent))
      mnu = Menu()
      Dim tsmRecent As ToolStripMenuItem = MenuItem(mnu, "RECENT")
      ' The first Recent entry shows the number, two spaces, then 202's name from the directory.
      Assert.StartsWith("202  Ben Carter", tsmRecent.DropDownItems(0).Text)
      ' Clicking the entry dials again; the test then checks only that a call to 202 exists.
      tsmRecent.DropDownItems(0).PerformClick()
      Assert.True(CallWith("202") IsNot Nothing, "Recent did not dial")
      mnu.Close()
    Finally
      HangupAll()
    End Try
  End Sub

  <Fact>
  Public Sub J3_TheEmptyRecentEntryClicksWithoutError()
    ' With Recent empty, the submenu still holds exactly one entry, which is checked here.
    gTrayMenu.ClearRecent()
    Dim mnu As ContextMenuStrip = Menu()
    Dim tsmRecent As ToolStripMenuItem = MenuItem(mnu, "RECENT")
    Assert.Equal(1, tsmRecent.DropDownItems.Count)
    Dim lActions As List(Of String) = Nothing
    ' Reported wraps Raised, so one click yields both the reported errors and the raised actions;
    ' neither an action nor a TrayItem_Click error may appear.
    Dim sErrors As String = Reported(Sub() lActions = Raised(Sub() tsmRecent.DropDownItems(0).PerformClick()))
    mnu.Close()
    Assert.DoesNotContain("TrayItem_Click", sErrors)
    Assert.Empty(lActions)
  End Sub

  '--- availability

  <Fact>
  Public Sub J4_TheAvailabilityMenuSetsTheUserStateAndChecksIt()
    Try
      Dim mnu As ContextMenuStrip = Menu()
      Dim tsmProfile As ToolStripMenuItem = MenuItem(mnu, "PROFILE")
      ' The second availability item sets the user state to BUSY. Its check mark follows the
      ' device's state, and only one item is checked at a time.
      tsmProfile.DropDownItems(1).PerformClick()
      mnu.Close()
      Assert.True(WaitFor(Function() CStr(gDevice.GetProperty("UserState")) = "BUSY"))
      Assert.True(WaitFor(Function() CType(tsmProfile.DropDownItems(1), ToolStripMenuItem).Checked))
      Assert.False(CType(tsmProfile.DropDownItems(0), ToolStripMenuItem).Checked)

      ' SessionStatus sets it with an absence text.
      SetUserState("AWAY", "On holiday", Nothing)
      Assert.True(WaitFor(Function() CType(tsmProfile.DropDownItems(2), ToolStripMenuItem).Checked))
      ' The absence text passed to SetUserState ends up in the device's Data packet.
      Assert.Equal("On holiday", CStr(CType(gDevice.GetProperty("Data"), dbPacket).Value("AbsenceText")))
    Finally
      ' Whatever the test reached, the user is made available again.
      SetUserState("Available")
    End Try
  End Sub

  '--- call control

  ' Holds the call for a transfer to ben, who answers; returns the consultation call's preview.
  Private Shared Function Consult(ByVal xCall As dbPacket) As Form
    ' SetupTransfer holds xCall and places a consultation call to 202. A dropped Answer connects
    ' ben, and the consultation call's preview is returned.
    Phone.SetupTransfer(xCall.Id, "202")
    Assert.True(CallWith("202") IsNot Nothing, "no consultation call")
    Drop("<Answer><Extension>202</Extension></Answer>")
    Return Preview(CallWith("202", "CONNECTED").Id)
  End Function

  <Fact>
  Public Sub J5_ThePreviewAnswersHoldsResumesCancelsConferencesAndTransfersCalls()
    Try
      Dim xCall As dbPacket = Ring("01632960105", "Control")
      Dim f As Form = Preview(xCall.Id)
      Button(f, "Answer(").PerformClick()
      Assert.True(CallWith("01632960105", "CONNECTED") IsNot Nothing, "Answer")
      Button(f, "Hold(").PerformClick()
      Assert.True(CallWith("01632960105", "HELD") IsNot Nothing, "Hold")
      Button(f, "Unhold(").PerformClick()
      Assert.True(CallWith("01632960105", "CONNECTED") IsNot Nothing, "Unhold")

      ' Cancel ends the consultation, and the original call must be CONNECTED again.
      Button(Consult(xCall), "Cancel(").PerformClick()
      Assert.True(CallWith("01632960105", "CONNECTED") IsNot Nothing, "Cancel")
      ' Conference joins both calls, and the original call becomes CONFERENCED; HangupAll then
      ' clears it and ben's side.
      Button(Consult(xCall), "Conference(").PerformClick()
      Assert.True(CallWith("01632960105", "CONFERENCED") IsNot Nothing, "Conference")
      HangupAll()

      ' The second call is answered directly. Complete hands it to ben and leaves this line
      ' ONHOOK.
      xCall = Ring("01632960106", "Transfer")
      Phone.Answer(xCall.Id)
      Button(Consult(xCall), "Complete(").PerformClick()
      Assert.True(WaitFor(Function() gDevice.State = "ONHOOK"), "Complete")
    Finally
      HangupAll()
    End Try
  End Sub

  <Fact>
  Public Sub J5_NewContactAndMultiActionGoToTheirDevices()
    Try
      Dim xCall As dbPacket = Ring("01632960107", "Newcontact Person")
      ' New contact creates a COMPANY entry named after the caller, with the caller's number as
      ' Telephone\Work.
      Button(Preview(xCall.Id), "DeviceAction(Action=CreateContact").PerformClick()
      Dim xResult As UCClient.dbResult = gSession.dbGet("COMPANY", New dbFilter("DisplayName", "Newcontact Person"))
      Assert.True(xResult.Success AndAlso xResult.FirstEntity IsNot Nothing, "no contact created")
      Assert.Equal("01632960107", CStr(xResult.FirstEntity.Value("Telephone\Work")))
      ' The call history's New contact: the name runs on past its comma.
      Common.DeviceAction("DeviceAction(Action=CreateContact,Tel=01632961301,Name=Okafor, Tunde)")
      xResult = gSession.dbGet("COMPANY", New dbFilter("Telephone\Work", "01632961301"))
      ' ?. turns a missing entity into Nothing and CStr gives "", so a missing contact fails the
      ' assertion instead of throwing.
      Assert.Equal("Okafor, Tunde", CStr(xResult.FirstEntity?.Value("DisplayName")))
    Finally
      HangupAll()
    End Try

    ' CallHistory raises MultiAction on the tray with an empty packet.
    Dim xValues As New dbPacket
    ' The action goes to the host unchanged, and its parameters are filled into the packet the
    ' caller passed, as DeviceId and Tel values.
    Dim lActions As List(Of String) = Raised(Sub() gTrayMenu.RaiseAction("MultiAction(DeviceId=101,Tel=202)", xValues))
    Assert.Equal(New String() {"MultiAction(DeviceId=101,Tel=202)"}, lActions.ToArray())
    Assert.Equal("101", CStr(xValues.Value("DeviceId")))
    Assert.Equal("202", CStr(xValues.Value("Tel")))
  End Sub

  <Fact>
  Public Sub J5_ACustomButtonRunsItsProgramWithThePreviewedCall()
    Dim sOut As String = IO.Path.Combine(Fixture.Folder, "custom-" & Guid.NewGuid().ToString("N") & ".txt")
    ' An application whose Id is BUTTON adds a button titled by its Text to call previews, with
    ' the tag Custom(Event7...). %Call\CallerContact\Tel% is expanded from the previewed call.
    xCombinedSettings.Value("User\Events\Applications\Event7\Id") = "BUTTON"
    xCombinedSettings.Value("User\Events\Applications\Event7\Text") = "Log the caller"
    xCombinedSettings.Value("User\Events\Applications\Event7\Application") = "/bin/sh"
    xCombinedSettings.Value("User\Events\Applications\Event7\Parameters") = "-c ""echo %Call\CallerContact\Tel% > " & sOut & """"
    Try
      ' A call in progress, and a second one ringing whose preview has the button.
      Phone.Answer(Ring("01632960117", "Talking").Id)
      Dim xCall As dbPacket = Ring("01632960108", "Custom")
      Button(Preview(xCall.Id), "Custom(Event7").PerformClick()
      Assert.True(WaitFor(Function() IO.File.Exists(sOut) AndAlso Len(IO.File.ReadAllText(sOut)) > 0), "the program did not run")
      ' Trim and removing line feeds strip the newline echo adds, leaving just the number.
      Assert.Equal("01632960108", Trim(IO.File.ReadAllText(sOut)).Replace(vbLf, ""))
    Finally
      xCombinedSettings.SubPacket("User\Events\Applications\Event7").RemoveFromParent()
      HangupAll()
    End Try
  End Sub

  '--- previews

  <Fact>
  Public Sub J6_AMessagePreviewShowsOnTopAndDismissMarksItRead()
    ' The thread id is a fresh GUID, so the filter finds only this test's message.
    Dim sThread As String = Guid.NewGuid().ToString()
    Drop("<Message><From>ben</From><Body>Preview " & sThread & "</Body><ThreadMessageId>" & sThread & "</ThreadMessageId></Message>")
    Dim xMessage As dbPacket = Nothing
    Assert.True(WaitFor(Function()
                          For Each x As dbPacket In CType(gDevice, UCClient.Interfaces.IDeviceMessaging).GetMessages(New dbFilter("ThreadMessageId", sThread), 10).Entities
                            xMessage = x
                          Next
                          Return xMessage IsNot Nothing
                        End Function))
    Dim f As Form = Preview(xMessage.Id)
    ' The preview must be visible and TopMost.
    Assert.True(f.Visible AndAlso f.TopMost, "the preview is not shown on top")
    Assert.Contains("Preview " & sThread, Child(f, "Message2").Text)
    ' Dismiss marks the message read and disposes the preview.
    Button(f, "setread(").PerformClick()
    Assert.True(WaitFor(Function() f.IsDisposed), "the preview stayed")
    Assert.Equal("0", CStr(Unread(xMessage.Id)))
  End Sub

  ''' <summary>
  ''' Looks a message up by its exact Body, without waiting. If up to ten match, the last one wins,
  ''' and Nothing is returned if none match.
  ''' </summary>
  Private Shared Function Message(ByVal sBody As String) As dbPacket
    Dim xFound As dbPacket = Nothing
    For Each x As dbPacket In CType(gDevice, UCClient.Interfaces.IDeviceMessaging).GetMessages(New dbFilter("Body", sBody), 10).Entities
      xFound = x
    Next
    Return xFound
  End Function

  Private Shared Function Unread(ByVal sId As String) As String
    ' Reads Unread straight from the session's MESSAGE table; a missing message makes FirstEntity
    ' Nothing and throws.
    Return CStr(gSession.dbGet("MESSAGE", New dbFilter("Id", sId)).FirstEntity.Value("Unread"))
  End Function

  <Fact>
  Public Sub J6_ClosingAMessagePreviewMarksThatMessageRead()
    ' Two messages of one thread: closing the second's preview marks the second, as Dismiss does.
    Dim sThread As String = Guid.NewGuid().ToString()
    Drop("<Message><From>ben</From><Body>First " & sThread & "</Body><ThreadMessageId>" & sThread & "</ThreadMessageId></Message>")
    Drop("<Message><From>ben</From><Body>Second " & sThread & "</Body><ThreadMessageId>" & sThread & "</ThreadMessageId></Message>")
    Dim lMessages As New List(Of dbPacket)
    Assert.True(WaitFor(Function()
                          lMessages.Clear()
                          For Each x As dbPacket In CType(gDevice, UCClient.Interfaces.IDeviceMessaging).GetMessages(New dbFilter("ThreadMessageId", sThread), 10).Entities
                            lMessages.Add(x)
                          Next
                          Return lMessages.Count = 2
                        End Function))
    ' The second entity in GetMessages order is the one whose preview is closed, and only it must
    ' turn read.
    Dim f As Form = Preview(lMessages(1).Id)
    ' The close button's OnClick is raised directly, as a user click would.
    Fire(Child(f, "btnClose"), "OnClick", EventArgs.Empty)
    Assert.True(WaitFor(Function() Unread(lMessages(1).Id) = "0"), "the closed message is still unread")
    ' The other message of the same thread stays unread ("1").
    Assert.Equal("1", Unread(lMessages(0).Id))
    Preview(lMessages(0).Id).Close()
  End Sub

  <Fact>
  Public Sub J6_ReplyToAMessageWithoutAThreadMarksItsThreadRead()
    Dim sBody As String = "Alone " & Guid.NewGuid().ToString()
    Dim sOther As String = "Other " & Guid.NewGuid().ToString()
    ' Carla's message is a control: it must still be unread at the end.
    Drop("<Message><From>carla</From><Body>" & sOther & "</Body></Message>")
    Drop("<Message><From>ben</From><Body>" & sBody & "</Body></Message>")
    Dim xMessage As dbPacket = Nothing, xOther As dbPacket = Nothing
    Assert.True(WaitFor(Function()
                          xMessage = Message(sBody)
                          xOther = Message(sOther)
                          Return xMessage IsNot Nothing AndAlso xOther IsNot Nothing
                        End Function))
    ' A device that sends no ThreadMessageId: the message starts its own thread.
    Dim xPacket As dbPacket = UCDatabase.StringToPacket("<Message><Id>" & xMessage.Id & "</Id><Body>" & sBody & "</Body>" &
      "<CreateUser><ShortName>ben</ShortName><Name>Ben Carter</Name></CreateUser><Banner><Label>Message</Label></Banner></Message>")
    ' The preview is replaced with a packet that has no ThreadMessageId, as such a device sends
    ' it.
    gTrayMenu.UpdatePreview(xMessage.Id, "MESSAGE", xPacket)
    ' The thread read action must mark the message itself read while leaving carla's message
    ' unread.
    Button(Preview(xMessage.Id), "setread(Thread").PerformClick()
    Assert.True(WaitFor(Function() Unread(xMessage.Id) = "0"), "the thread is still unread")
    Assert.Equal("1", Unread(xOther.Id))
    ' Forms titled Message are closed, and then the other message's preview.
    CloseForms("Message")
    Preview(xOther.Id).Close()
  End Sub

  ' A call packet as the device sends it, with n actions.
  Private Shared Function CallPacket(ByVal sId As String, ByVal nActions As Integer) As dbPacket
    ' Builds an incoming RINGING connection from "Eight" to 201 with an empty Actions list. The
    ' loop appends nActions entries with texts "Action i" and actions "Probe(i)".
    Dim x As dbPacket = UCDatabase.StringToPacket("<Connection><Id>" & sId & "</Id><Direction>I</Direction><State>RINGING</State>" &
      "<Call><CallerContact><DisplayName>Eight</DisplayName><Tel>01632960109</Tel></CallerContact><CalledContact><Tel>201</Tel></CalledContact></Call><Actions/></Connection>")
    For i As Integer = 1 To nActions
      Dim xAction As New dbPacket("Action")
      xAction.Value("Text") = "Action " & i
      xAction.Value("Action") = "Probe(" & i & ")"
      x.SubPacket("Actions").Append(xAction)
    Next
    Return x
  End Function

  <Fact>
  Public Sub J6_AnUpdateWithFewerActionsHidesTheEighthButton()
    ' The "T" plus GUID id matches no real connection, so only UpdatePreview drives this preview.
    Dim sId As String = "T" & Guid.NewGuid().ToString("N")
    Try
      ' Eight actions fill every button, so button 8 is shown.
      gTrayMenu.UpdatePreview(sId, "CONNECTION", CallPacket(sId, 8))
      Dim f As Object = Preview(sId)
      Assert.True(WaitFor(Function() f.btnActions(8).Visible))
      gTrayMenu.UpdatePreview(sId, "CONNECTION", CallPacket(sId, 2))
      ' After the update to two actions, the UI is pumped so the preview can redraw. Buttons 1–2
      ' hold the actions, 3 holds New contact, and 4–8 must be hidden again.
      Fixture.Pump(200)
      ' The two actions and "New contact" (the caller has no contact actions).
      Assert.Equal("DeviceAction(Action=CreateContact)", CStr(f.btnActions(3).Tag))
      For i As Integer = 4 To 8
        Assert.False(f.btnActions(i).Visible, "button " & i & " still shown")
      Next
    Finally
      ' The preview is removed even if an assertion fails, so it does not outlive the test.
      gTrayMenu.RemovePreview(sId)
      Fixture.Pump(200)
    End Try
  End Sub

  <Fact>
  Public Sub J6_AClickOnTheCallPanelShowsTheCallOnce()
    Dim sId As String = "T" & Guid.NewGuid().ToString("N")
    Try
      gTrayMenu.UpdatePreview(sId, "CONNECTION", CallPacket(sId, 1))
      Dim f As Form = Preview(sId)
      ' One click on the call panel must raise ShowCall with the connection id exactly once.
      Dim lActions As List(Of String) = Raised(Sub() Fire(Child(f, "pnlCall"), "OnClick", EventArgs.Empty))
      Assert.Equal(New String() {"ShowCall(" & sId & ")"}, lActions.ToArray())
    Finally
      gTrayMenu.RemovePreview(sId)
      Fixture.Pump(200)
      ' ShowCall may open a window titled Call; it is closed here.
      CloseForms("Call")
    End Try
  End Sub

  '--- hints and clipboard dialing

  <Fact>
  Public Sub J7_AHintShowsUntilItsBalloonIsClosedOnce()
    ' A GUID hint name has never been shown before. ShowHint returns True until the balloon is
    ' closed, then False, and it stores "1" under User\Hint\name.
    Dim sHint As String = "Test" & Guid.NewGuid().ToString("N")
    Assert.True(gTrayMenu.ShowHint(sHint, "A hint"))
    Assert.True(gTrayMenu.ShowHint(sHint, "A hint"))
    Fire(gTrayMenu.TrayIcon, "OnBalloonTipClosed", EventArgs.Empty)
    Assert.False(gTrayMenu.ShowHint(sHint, "A hint"))
    Assert.Equal("1", Common.GetSetting("User\Hint\" & sHint, ""))
  End Sub

  <Fact>
  Public Sub J7_AClickedHintIsRecordedAsShown()
    Dim sHint As String = "Test" & Guid.NewGuid().ToString("N")
    ' Clicking the balloon records the hint as shown, just as closing it does.
    Assert.True(gTrayMenu.ShowHint(sHint, "A hint"))
    Fire(gTrayMenu.TrayIcon, "OnBalloonTipClicked", EventArgs.Empty)
    Assert.Equal("1", Common.GetSetting("User\Hint\" & sHint, ""))
  End Sub

  <Fact>
  Public Sub J7_ACopiedNumberOffersItselfAndAClickDialsIt()
    ClipDialing = True
    ' The rules as the settings dialog saves them: no minimum or maximum, numbers starting with 0.
    xCombinedSettings.Value("User\Dialing\ValidMin") = ""
    xCombinedSettings.Value("User\Dialing\ValidMax") = ""
    xCombinedSettings.Value("User\Dialing\ValidStart") = "0"
    Try
      ' Not a number the rules allow: no offer.
      Clipboard.SetText("9876 543")
      Fixture.Pump(2200)
      Assert.NotEqual("Dial(9876543)", CStr(gTrayMenu.TrayIcon.Tag))
      ' Spaces and the dash are stripped, so "0163 296-0110" is offered as Dial(01632960110) in
      ' the icon's Tag, and clicking the balloon dials it.
      Clipboard.SetText("0163 296-0110")
      Assert.True(WaitFor(Function() CStr(gTrayMenu.TrayIcon.Tag) = "Dial(01632960110)"), "no balloon for the copied number")
      Fire(gTrayMenu.TrayIcon, "OnBalloonTipClicked", EventArgs.Empty)
      Assert.True(CallWith("01632960110") IsNot Nothing, "the balloon did not dial the number")
    Finally
      ' Clipboard dialing and ValidStart are reset; ValidMin and ValidMax stay empty.
      ClipDialing = False
      xCombinedSettings.Value("User\Dialing\ValidStart") = ""
      HangupAll()
    End Try
  End Sub

  <Fact>
  Public Sub J7_AClosedBalloonLeavesNoNumberForTheNext()
    ClipDialing = True
    Try
      Clipboard.SetText("0163 296 0111")
      ' The number is offered in the Tag, then the balloon is closed without a click.
      Assert.True(WaitFor(Function() CStr(gTrayMenu.TrayIcon.Tag) = "Dial(01632960111)"))
      Fire(gTrayMenu.TrayIcon, "OnBalloonTipClosed", EventArgs.Empty)
      ' A balloon without a tag (a licence warning, the settings) is clicked.
      Fire(gTrayMenu.TrayIcon, "OnBalloonTipClicked", EventArgs.Empty)
      ' The later click must not dial the number the closed balloon offered; the line must still
      ' be ONHOOK after 500 ms.
      Fixture.Pump(500)
      Assert.True(gDevice.State = "ONHOOK", "an old clipboard number was dialed")
    Finally
      ClipDialing = False
      HangupAll()
    End Try
  End Sub

  '--- mute during calls

  Private Shared ReadOnly Property SystemMuted As Boolean
    Get
      ' Reads Win32's private static SystemMuted flag by reflection, hence GetValue(Nothing).
      Return CBool(GetType(Win32).GetField("SystemMuted", Flags).GetValue(Nothing))
    End Get
  End Property

  Private Shared Function WaveVolume() As Integer
    Dim n As Integer
    ' Reads the wave-out volume of device 0 into n.
    Win32.waveOutGetVolume(0, n)
    Return n
  End Function

  ''' <summary>
  ''' Sets a known volume, turns SoundMute on and rings; while ringing, the flag must be set and the
  ''' volume 0. Finally hangs up and clears SoundMute even when the assertion fails.
  ''' </summary>
  Private Shared Sub MutedCall(ByVal sFrom As String, ByVal nVolume As Integer)
    Win32.waveOutSetVolume(0, nVolume)
    xCombinedSettings.Value("User\Interface\SoundMute") = "1"
    Try
      Ring(sFrom, "Mute")
      Assert.True(WaitFor(Function() SystemMuted AndAlso WaveVolume() = 0), "not muted while ringing")
    Finally
      HangupAll()
      xCombinedSettings.Value("User\Interface\SoundMute") = ""
    End Try
  End Sub

  <Fact>
  Public Sub J8_SoundIsMutedDuringACallAndRestoredAfter()
    ' The volume set before the call must come back exactly after it.
    MutedCall("01632960112", &H60006000)
    Assert.True(WaitFor(Function() Not SystemMuted), "still muted after the call")
    Assert.Equal(&H60006000, WaveVolume())
  End Sub

  <Fact>
  Public Sub J8_TheMuteIsUndoneAlsoWhenTheVolumeWasZero()
    ' With the volume already 0, the volume alone cannot show that anything changed, yet
    ' SystemMuted must still be cleared after the call.
    MutedCall("01632960113", 0)
    Assert.True(WaitFor(Function() Not SystemMuted), "still muted after the call")
  End Sub

  ' The file the sound player was last given.
  Private Shared Function Played() As String
    ' Reads Common's private static player field by reflection; before any sound has played it is
    ' Nothing, and "" is returned.
    Dim oPlayer As AxWMPLib.AxWindowsMediaPlayer = GetType(Common).GetField("m_Player", Flags).GetValue(Nothing)
    Return If(oPlayer Is Nothing, "", oPlayer.URL)
  End Function

  <Fact>
  Public Sub J8_RingingWaitingAndMessageSoundsReachThePlayer()
    Dim aSounds() As String = {"RingingSound", "WaitingSound", "MessageSound"}
    For Each sName As String In aSounds
      ' Empty .wav files are enough, because only the URL handed to the player is checked.
      IO.File.WriteAllText(IO.Path.Combine(Fixture.Folder, sName & ".wav"), "")
      xCombinedSettings.Value("User\Interface\" & sName) = IO.Path.Combine(Fixture.Folder, sName & ".wav")
    Next
    Try
      ' The answered first call gives the ringing sound, a second call during it gives the waiting
      ' sound, and a dropped message gives the message sound.
      Phone.Answer(Ring("01632960131", "Sound").Id)
      Assert.True(WaitFor(Function() Played().EndsWith("RingingSound.wav")), "no ringing sound")
      Ring("01632960132", "Waiting")
      Assert.True(WaitFor(Function() Played().EndsWith("WaitingSound.wav")), "no waiting sound")
      Dim sBody As String = "Sound " & Guid.NewGuid().ToString("N")
      Drop("<Message><From>ben</From><Body>" & sBody & "</Body></Message>")
      Assert.True(WaitFor(Function() Played().EndsWith("MessageSound.wav")), "no message sound")
      Preview(Message(sBody).Id).Close()
    Finally
      ' The sound settings are cleared and the line freed even if an assertion fails.
      For Each sName As String In aSounds
        xCombinedSettings.Value("User\Interface\" & sName) = ""
      Next
      HangupAll()
    End Try
  End Sub

  '--- the dial overlay

  <Fact>
  Public Sub J9_TheOverlayBesideANumberDialsItAndHangsUp()
    Dim fTarget As New Form
    fTarget.StartPosition = FormStartPosition.Manual
    fTarget.Location = New Drawing.Point(200, 200)
    fTarget.Size = New Drawing.Size(320, 120)
    Dim tb As New TextBox
    tb.Text = "202"
    tb.Location = New Drawing.Point(30, 30)
    fTarget.Controls.Add(tb)
    fTarget.Show()
    Fixture.Pump(200)
    Try
      Dim r As Drawing.Rectangle = fTarget.RectangleToScreen(tb.Bounds)
      Cursor.Position = New Drawing.Point(r.Left + 5, r.Top + r.Height \ 2)
      Dim sErrors As String = Reported(Sub()
                                         ' MoveWindow is called directly with the box's handle and
                                         ' screen rectangle. The 2200 ms pump runs inside
                                         ' Reported, so errors from the overlay during that time
                                         ' are captured too.
                                         gfrmDial.MoveWindow(tb.Handle, r)
                                         Fixture.Pump(2200)
                                       End Sub)
      Assert.DoesNotContain("frmDial", sErrors)
      Assert.True(gfrmDial.Visible, "the overlay is not shown")
      ' The overlay sits 2 px left of and above the box: a box at screen (232, 261) puts it at
      ' (230, 259).
      Assert.Equal(New Drawing.Point(r.Left - 2, r.Top - 2), gfrmDial.Location)

      CType(Child(gfrmDial, "btnDial"), Button).PerformClick()
      Assert.True(CallWith("202") IsNot Nothing, "the overlay did not dial")
      ' Hang up becomes enabled only once the call is up, so the test waits for that before
      ' clicking it.
      Assert.True(WaitFor(Function() Child(gfrmDial, "btnHangup").Enabled))
      CType(Child(gfrmDial, "btnHangup"), Button).PerformClick()
      Assert.True(WaitFor(Function() gDevice.State = "ONHOOK"), "the overlay did not hang up")

      ' The mouse leaves: the overlay hides.
      Cursor.Position = New Drawing.Point(700, 600)
      Assert.True(WaitFor(Function() Not gfrmDial.Visible), "the overlay stayed")
      ' Exit closes the overlay, then disposes it: it leaves the clipboard chain without an error.
      Dim fDial As New frmDial
      fDial.Show()
      fDial.Close()
      fDial.Dispose()
    Finally
      fTarget.Close()
      HangupAll()
    End Try
  End Sub

  <Fact>
  Public Sub J9_ARuleNamingTheTextBoxUnderTheCursorShowsTheOverlayThere()
    ' The text box is left at its default size; only the rule decides whether the overlay appears.
    Dim fTarget As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(200, 200)}
    Dim tb As New TextBox With {.Text = "202", .Location = New Drawing.Point(30, 30)}
    fTarget.Controls.Add(tb)
    fTarget.Show()
    xCombinedSettings.Value("User\Dialing\ApplicationOn") = "1"
    ' The rule names the text box's application (from Win32.GetApplication), the TextBox type as
    ' the form, and no text box name. The overlay must then appear from the cursor alone, without
    ' a MoveWindow call.
    xCombinedSettings.SubPacket("User\Dialing\ApplicationTextboxes", True).Append(New dbPacket("Textbox", "Type=Windows,Application=" & Win32.GetApplication(tb.Handle) & ",Form=" & GetType(TextBox).FullName & ",Textbox="))
    Try
      Dim r As Drawing.Rectangle = fTarget.RectangleToScreen(tb.Bounds)
      Cursor.Position = New Drawing.Point(r.Left + 5, r.Top + r.Height \ 2)
      Assert.True(WaitFor(Function() gfrmDial.Visible), "the overlay is not shown")
      Assert.Equal(New Drawing.Point(r.Left - 2, r.Top - 2), gfrmDial.Location)
    Finally
      ' The rule is switched off and removed, and the overlay hidden, so later tests start without
      ' it.
      xCombinedSettings.Value("User\Dialing\ApplicationOn") = "0"
      xCombinedSettings.Remove("User\Dialing\ApplicationTextboxes")
      fTarget.Close()
      gfrmDial.HideWindow()
    End Try
  End Sub

  '--- the keypad

  Private Shared Function Keypad() As Form
    Dim fFound As Form = Nothing
    WaitFor(Function()
              For Each f As Form In Application.OpenForms
                ' The keypad is found by form Name; disposed forms are skipped.
                If f.Name = "frmDigits" AndAlso Not f.IsDisposed Then fFound = f
              Next
              Return fFound IsNot Nothing
            End Function)
    Return fFound
  End Function

  <Fact>
  Public Sub J10_TheKeypadSendsDigitsOnItsCallAndClosesWhenAnotherWindowIsInFront()
    Dim fOther As New Form
    Try
      Dim xCall As dbPacket = Ring("01632960114", "Keypad")
      Phone.Answer(xCall.Id)
      Button(Preview(xCall.Id), "SendDigits(").PerformClick()
      Dim fKeys As Form = Keypad()
      Assert.True(fKeys IsNot Nothing, "no keypad")
      ' Digit1, Digit2 and Digit10 must send "12*" on the call the keypad was opened for.
      For Each sKey As String In New String() {"Digit1", "Digit2", "Digit10"}
        CType(Child(fKeys, sKey), Button).PerformClick()
      Next
      Assert.Equal("12*", CStr(CallWith("01632960114").Value("Digits")))
      ' After 600 ms the keypad must still be open; it closes only once another window is
      ' activated in front of it.
      Fixture.Pump(600)
      Assert.False(fKeys.IsDisposed, "the keypad closed by itself")
      fOther.Show()
      fOther.Activate()
      Assert.True(WaitFor(Function() fKeys.IsDisposed), "the keypad stayed behind another window")
    Finally
      fOther.Close()
      HangupAll()
    End Try
  End Sub

  <Fact>
  Public Sub J10_AKeypadSendsNothingIntoAnotherCall()
    Dim fKeys As Form = Nothing
    Try
      Dim xHeld As dbPacket = Ring("01632960115", "Held")
      Phone.Answer(xHeld.Id)
      ' A second call holds the first; the keypad is opened for the held one.
      Phone.MakeCall("01632960116")
      Assert.True(CallWith("01632960116") IsNot Nothing)
      Assert.True(CallWith("01632960115", "HELD") IsNot Nothing)
      ' The keypad is opened through RunAction for the held call. Digit5 must not reach the active
      ' call, whose Digits stay "".
      RunAction("SendDigits(ConnectionId=" & xHeld.Id & ")", Nothing)
      fKeys = Keypad()
      CType(Child(fKeys, "Digit5"), Button).PerformClick()
      Assert.Equal("", CStr(CallWith("01632960116").Value("Digits")))
    Finally
      ' The keypad is closed only if it was found, and the line is then freed.
      If fKeys IsNot Nothing Then fKeys.Close()
      HangupAll()
    End Try
  End Sub

End Class
