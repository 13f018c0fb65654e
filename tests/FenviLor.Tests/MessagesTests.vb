''' <summary>
''' Messages: Chat, MessageHistory, ctlMessage, ctlMessage3 and frmMsgOptions on the
''' stand-in switch, signed in as anna (extension 201). Other users' messages come in as files
''' dropped in the device's drop folder; each test uses its own thread and texts.
''' </summary>
Public Class MessagesTests

  ''' <summary>
  ''' Public alone would miss the protected On* methods that Fire calls, so the search also takes
  ''' NonPublic members, and Instance because those methods are not shared.
  ''' </summary>
  Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

  Public Sub New()
    ' xUnit builds a new instance of this class for each test, so the sign-in runs before every
    ' test, not once for the whole class.
    Fixture.SignIn()
  End Sub

  Private Shared ReadOnly Property Device As UCClient.Interfaces.IDeviceMessaging
    Get
      ' CType throws InvalidCastException if gDevice does not implement the messaging interface,
      ' so a wrong device fails here and not later in a test.
      Return CType(gDevice, UCClient.Interfaces.IDeviceMessaging)
    End Get
  End Property

  ' Raises a control's own event the way user input does (OnClick, OnKeyDown, ...).
  Private Shared Sub Fire(ByVal o As Object, ByVal sMethod As String, ByVal e As EventArgs)
    ' GetMethod matches the exact runtime type of e. A KeyEventArgs finds OnKeyDown(KeyEventArgs),
    ' and EventArgs.Empty finds OnClick(EventArgs). With no match, GetMethod returns Nothing and
    ' the call throws NullReferenceException. An exception raised inside the handler comes back
    ' wrapped in a TargetInvocationException.
    o.GetType().GetMethod(sMethod, Flags, Nothing, New Type() {e.GetType()}, Nothing).Invoke(o, New Object() {e})
  End Sub

  Private Shared Function OnForm(ByVal ctl As Control) As Form
    ' Showing the form creates the handles and runs layout, which the controls need before they
    ' load or paint. The caller owns the form and closes it at the end of the test.
    Dim f As New Form
    f.ClientSize = New Drawing.Size(420, 480)
    ctl.Dock = DockStyle.Fill
    f.Controls.Add(ctl)
    f.Show()
    Return f
  End Function

  ' A message from another user to anna, played by the stand-in switch from the drop folder.
  Private Shared Function Drop(ByVal sFrom As String, ByVal sBody As String, ByVal sThread As String) As dbPacket
    ' A fresh GUID file name keeps parallel or repeated drops from overwriting each other.
    Dim sFile As String = IO.Path.Combine(Fixture.DropFolder, Guid.NewGuid().ToString("N"))
    ' The texts go into the XML unescaped, so callers pass only letters, digits, spaces, hyphens
    ' and plain punctuation. The file gets a .tmp name first so that it is not an .xml file while
    ' it is half written.
    IO.File.WriteAllText(sFile & ".tmp", "<Message><From>" & sFrom & "</From><Body>" & sBody & "</Body><ThreadMessageId>" & sThread & "</ThreadMessageId></Message>")
    ' The rename makes the complete .xml file appear in one step, so a reader that picks up .xml
    ' files never sees a partial one.
    IO.File.Move(sFile & ".tmp", sFile & ".xml")
    Dim xMessage As dbPacket = Nothing
    ' The lambda stores the match and also reports whether one exists, so xMessage holds the
    ' packet from the check that succeeded. Each body carries a GUID, so no other test's message
    ' can match.
    Assert.True(WaitFor(Function()
                          xMessage = Find(sBody)
                          Return xMessage IsNot Nothing
                        End Function), "the dropped message did not arrive")
    Return xMessage
  End Function

  Private Shared Function Messages(ByVal xFilter As dbFilter) As List(Of dbPacket)
    Dim lMessages As New List(Of dbPacket)
    ' At most 100 messages come back. A larger match set is cut off.
    Dim xResult As dbResult = Device.GetMessages(xFilter, 100)
    ' A failed lookup gives an empty list rather than an exception. Find then returns Nothing and
    ' count asserts fail with a plain mismatch.
    If xResult.Success Then lMessages.AddRange(xResult.Entities)
    Return lMessages
  End Function

  Private Shared Function Find(ByVal sBody As String) As dbPacket
    For Each xMessage As dbPacket In Messages(New dbFilter("Body", sBody))
      ' Returns on the first element, so with several matches the one that comes first in the
      ' device's result wins.
      Return xMessage
    Next
    Return Nothing
  End Function

  ' The texts of the bubbles a Chat shows.
  Private Shared Function Bubbles(ByVal c As Chat) As List(Of String)
    Dim lTexts As New List(Of String)
    ' Only ctlMessage3 children count as bubbles. Any other control in the private panel is
    ' skipped, and the order follows the panel's Controls collection.
    For Each ctl As Control In CType(Mem(c, "pnlMessages"), Control).Controls
      If TypeOf ctl Is ctlMessage3 Then lTexts.Add(ctl.Text)
    Next
    Return lTexts
  End Function

  Private Shared Function Grid(ByVal h As MessageHistory) As DataGridView
    Return CType(Mem(h, "grdDevice"), DataGridView)
  End Function

  Private Shared Function RowOf(ByVal h As MessageHistory, ByVal sBody As String) As DataGridViewRow
    For Each r As DataGridViewRow In Grid(h).Rows
      ' Column 2 holds the message text and is compared exactly. The first matching row wins, and
      ' Nothing means none, which the WaitFor loops rely on.
      If CStr(r.Cells(2).Value) = sBody Then Return r
    Next
    Return Nothing
  End Function

  Private Shared Function PreviewOf(ByVal sMessageId As String) As Form
    For Each f As Form In Application.OpenForms
      ' The preview form is matched by its type name and by a Tag that holds the message id.
      ' Disposed forms can still be listed for a moment, so they are skipped.
      If f.GetType().Name = "frmPreview" AndAlso Not f.IsDisposed AndAlso CStr(f.Tag) = sMessageId Then Return f
    Next
    Return Nothing
  End Function

  ' --- what the windows do

  <Fact>
  Public Sub ChatLoadsItsThreadShowsNewMessagesAndMarksThemRead()
    ' A fresh thread id keeps other tests' messages out of this thread's history.
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Thread start " & sThread, sThread)
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    ' This is checked without waiting, because the thread's existing messages must be present once
    ' Initialize returns.
    Assert.True(Bubbles(c).Contains("Thread start " & sThread))

    Drop("ben", "Later " & sThread, sThread)
    ' A message arriving later reaches the open Chat asynchronously, so the test polls for it.
    Assert.True(WaitFor(Function() Bubbles(c).Contains("Later " & sThread)))
    For Each xMessage As dbPacket In Messages(New dbFilter("ThreadMessageId", sThread))
      ' Every message in the thread must now be marked read. If the filter returned nothing, the
      ' loop would pass without checking.
      Assert.Equal("0", CStr(xMessage.Value("Unread")))
    Next
    f.Close()
  End Sub

  <Fact>
  Public Sub ChatSendsCtrlEnterOncePerValidDestination()
    Dim sBody As String = "Lunch? " & Guid.NewGuid().ToString()
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    ' The destination list has one name with no matching user, so the send must skip it.
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), "ben; nobody; carla")
    Dim rtbDestination As RichTextBox = c.rtbDestination
    Assert.True(WaitFor(Function() rtbDestination.Text = "ben; nobody; carla"))

    Dim rtb As RichTextBox = CType(Mem(Mem(c, "msgCreate"), "rtb"), RichTextBox)
    ' The trailing linefeed and a caret at the end copy what the box holds right after a real
    ' Enter keystroke.
    rtb.Text = sBody & vbLf
    rtb.SelectionStart = rtb.TextLength
    ' KeyDown carries the Control modifier and KeyUp carries Enter alone, as a real Ctrl+Enter
    ' keystroke produces.
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter Or Keys.Control))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))

    Dim lSent As List(Of dbPacket) = Messages(New dbFilter("Body", sBody))
    ' Three names were given and one is not a user, so exactly two messages go out, one for each
    ' valid destination.
    Assert.Equal(2, lSent.Count)
    Dim lTo As List(Of String) = lSent.ConvertAll(Function(x) CStr(x.Value("Destination")))
    ' The device's order is not part of the rule, so the destinations are sorted before they are
    ' compared.
    lTo.Sort()
    Assert.Equal("ben,carla", String.Join(",", lTo.ToArray()))
    ' Both copies share one thread id, so replies from either recipient join the same
    ' conversation.
    Assert.Equal(CStr(lSent(0).Value("ThreadMessageId")), CStr(lSent(1).Value("ThreadMessageId")))
    Assert.True(Bubbles(c).Contains(sBody))
    ' The composer is empty after a send.
    Assert.Equal("", rtb.Text)
    f.Close()
  End Sub

  <Fact>
  Public Sub MessageHistoryListsThreadsByDayUnreadInItalicsAndReloadsOnNewMessages()
    Dim sBody As String = "Unread " & Guid.NewGuid().ToString()
    ' An empty thread id drops the message outside any thread.
    Drop("carla", sBody, "")
    Dim h As New MessageHistory
    Dim f As Form = OnForm(h)
    h.Initialize(gDevice)
    Assert.True(WaitFor(Function() RowOf(h, sBody) IsNot Nothing))
    Dim r As DataGridViewRow = RowOf(h, sBody)
    Assert.True(r.DefaultCellStyle.Font.Italic)
    ' Column 1 shows the sender's display name, not the login name used in the drop.
    Assert.Equal("Carla Diaz", CStr(r.Cells(1).Value))
    ' Its day's group row comes above it.
    Dim xGroup As dbPacket = Nothing
    ' Walks upward from the message row. Group rows are told apart by carrying an "Open" value,
    ' with "@@@" as the default for rows that lack it. The loop stops at the first group row it
    ' meets, which is this message's day.
    For i As Integer = r.Index - 1 To 0 Step -1
      xGroup = CType(Grid(h).Rows(i).Tag, dbPacket)
      If xGroup.Value("Open", "@@@") <> "@@@" Then Exit For
    Next
    ' "Y" means the day's group is expanded, so its message rows are visible.
    Assert.Equal("Y", CStr(xGroup.Value("Open")))

    Dim sLater As String = "Reload " & Guid.NewGuid().ToString()
    Drop("ben", sLater, "")
    ' A message dropped while the window is open must appear without any action, so the list
    ' reloads itself.
    Assert.True(WaitFor(Function() RowOf(h, sLater) IsNot Nothing))
    f.Close()
  End Sub

  <Fact>
  Public Sub MessageHistorySearchesTheBodyOfEveryMessage()
    Dim sThread As String = Guid.NewGuid().ToString()
    Drop("ben", "Needle one " & sThread, sThread)
    ' Both bodies contain the thread GUID, which then serves as a search term that matches only
    ' these two messages.
    Drop("ben", "Needle two " & sThread, sThread)
    Dim h As New MessageHistory
    Dim f As Form = OnForm(h)
    h.Initialize(gDevice)
    ' Switches the window to its messages view before searching.
    CType(Mem(h, "tsMessages"), ToolStripMenuItem).PerformClick()
    Dim tsSearch As ToolStripTextBox = CType(Mem(h, "tsSearch"), ToolStripTextBox)
    tsSearch.Font = New Drawing.Font(tsSearch.Font, Drawing.FontStyle.Regular)
    tsSearch.Text = sThread
    ' A search from page 2 starts at page 1.
    CType(Mem(h, "NavPage"), ToolStripTextBox).Text = "2"
    CType(Mem(h, "ToolStripButton1"), ToolStripButton).PerformClick()

    ' Only the two messages that hold the text are listed, each under its day.
    Assert.True(WaitFor(Function()
                          Dim nFound As Integer = 0
                          For Each r As DataGridViewRow In Grid(h).Rows
                            ' A row without a Tag means the grid is still filling, so the check
                            ' waits.
                            If r.Tag Is Nothing Then Return False
                            ' Group rows are skipped. Only message rows must contain the search
                            ' text.
                            If CType(r.Tag, dbPacket).Value("Open", "@@@") <> "@@@" Then Continue For
                            ' InStr is 1-based and returns 0 when the text is absent, so any
                            ' listed message without the GUID fails the check at once.
                            If InStr(CStr(r.Cells(2).Value), sThread) = 0 Then Return False
                            nFound += 1
                          Next
                          ' Exactly two message rows must remain, one for each dropped needle.
                          Return nFound = 2
                        End Function))
    f.Close()
  End Sub

  <Fact>
  Public Sub MessageHistoryOpensStartsAndDeletes()
    Dim sBody As String = "Open me " & Guid.NewGuid().ToString()
    Dim xMessage As dbPacket = Drop("ben", sBody, "")
    Dim h As New MessageHistory
    Dim f As Form = OnForm(h)
    Dim lActions As New List(Of String)
    ' Records each action as "name:id", with an empty id when the action carries no packet.
    AddHandler h.DoAction, Sub(sAction, xValues) lActions.Add(sAction & ":" & If(xValues Is Nothing, "", xValues.Id))
    h.Initialize(gDevice)
    Assert.True(WaitFor(Function() RowOf(h, sBody) IsNot Nothing))
    Dim r As DataGridViewRow = RowOf(h, sBody)

    ' A content click on the text cell of the row stands in for the user opening the message.
    Fire(Grid(h), "OnCellContentClick", New DataGridViewCellEventArgs(2, r.Index))
    CType(Mem(h, "tsNew"), ToolStripButton).PerformClick()
    ' Opening raises "Message" with the clicked message's id. The New button raises "NewMessage"
    ' with no packet.
    Assert.Equal(New String() {"Message:" & xMessage.Id, "NewMessage:"}, lActions.ToArray())

    Grid(h).ClearSelection()
    ' Clearing first makes this row the only selection, so Delete removes just this message.
    r.Selected = True
    CType(Mem(h, "tsDelete"), ToolStripButton).PerformClick()
    ' The message is checked right away: it must be gone from the device once Delete returns. The
    ' grid catches up asynchronously, so it is polled next.
    Assert.Null(Find(sBody))
    Assert.True(WaitFor(Function() RowOf(h, sBody) Is Nothing))
    f.Close()
  End Sub

  <Fact>
  Public Sub MessageCardRendersAMessageAndReturnsItsValues()
    ' The card type is fetched by name from the Chat's assembly. The True argument lets Activator
    ' use a non-public constructor.
    Dim c As Control = CType(Activator.CreateInstance(GetType(Chat).Assembly.GetType("FenviLor.ctlMessage"), True), Control)
    Dim f As Form = OnForm(New Panel)
    c.Width = 300
    f.Controls(0).Controls.Add(c)
    ' The packet is built from a "Key=Value,..." list. The sender's name goes in as a separate
    ' value because its key is a path with a backslash.
    Dim xMessage As New dbPacket("MESSAGE", "Id=77,ThreadMessageId=70,Destination=anna,Body=See you at 3,Sent=2024-06-04 10:01:00")
    xMessage.Value("CreateUser\Name") = "Ben Carter"
    ' Render and GetValues are called late-bound through Object, since the card type is not
    ' referenced directly here.
    Dim o As Object = c
    o.Render(xMessage)

    Assert.Equal("Ben Carter", CType(Mem(c, "From"), Label).Text)
    ' The body label puts a "To:" line with the destination above the text, separated by a CRLF.
    Assert.Equal("To: anna" & vbCrLf & "See you at 3", CType(Mem(c, "Body"), Label).Text)
    Assert.NotNull(CType(Mem(c, "picTl"), PictureBox).Image)
    Dim xValues As dbPacket = o.GetValues()
    Assert.Equal("anna", CStr(xValues.Value("Destination")))
    ' GetValues carries the thread id 70, not the message id 77, so a reply made from the card
    ' joins the thread.
    Assert.Equal("70", CStr(xValues.Value("ThreadMessageId")))
    f.Close()
  End Sub

  <Fact>
  Public Sub OptionsPaletteReturnsTheClickedEmoticonOrStyle()
    Dim f As New frmMsgOptions
    ' A Windows Forms timer ticks through the UI message loop, so the click lands while ShowEmo is
    ' waiting for a choice.
    Dim tClick As New Timer
    ' The tick handler reads sClick only when it fires, so changing it later points the same
    ' handler at another label.
    Dim sClick As String = "emo2"
    tClick.Interval = 200
    AddHandler tClick.Tick, Sub()
                              ' The timer stops first, so each Start gives one click.
                              tClick.Stop()
                              Fire(Mem(f, sClick), "OnClick", EventArgs.Empty)
                            End Sub
    tClick.Start()
    ' The label "emo2" maps to the emoticon text ":-(".
    Assert.Equal(":-(", f.ShowEmo(New Drawing.Point(10, 10)))

    f = New frmMsgOptions
    sClick = "lblItalic"
    tClick.Start()
    ' The italic label returns the style code "I".
    Assert.Equal("I", f.ShowFont(New Drawing.Point(10, 10)))
  End Sub

  <Fact>
  Public Sub DroppedMessageShowsAsPreviewUnlessItsThreadIsOpenInAChat()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("carla", "Preview " & sThread, sThread)
    ' With no Chat open on the thread, a dropped message opens a preview window tagged with its
    ' id.
    Assert.True(WaitFor(Function() PreviewOf(xFirst.Id) IsNot Nothing))

    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    Dim xSecond As dbPacket = Drop("carla", "In chat " & sThread, sThread)
    Assert.True(WaitFor(Function() Bubbles(c).Contains("In chat " & sThread)))
    ' The bubble shows before this check, so a preview for this message would already be listed.
    ' None is expected, because the thread is open in a Chat.
    Assert.Null(PreviewOf(xSecond.Id))
    f.Close()
  End Sub

  <Fact>
  Public Sub ComposerButtonsPutInAnEmoticonAndSendBoldAsTokens()
    Dim sBody As String = "Bold " & Guid.NewGuid().ToString()
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), "ben")
    Assert.True(WaitFor(Function() c.rtbDestination.Text = "ben"))
    Dim m As Object = Mem(c, "msgCreate")
    Dim rtb As RichTextBox = CType(Mem(m, "rtb"), RichTextBox)
    rtb.Text = sBody
    ' Selects the first four characters, "Bold", so that only they get the bold style.
    rtb.Select(0, 4)
    Palette(CType(Mem(m, "btnFont"), Button), "lblBold")
    ' Moves the caret to the end so the emoticon goes after the text.
    rtb.Select(rtb.TextLength, 0)
    Palette(CType(Mem(m, "btnEmo"), Button), "emo1")
    ' The trailing linefeed matches the state a typed Enter leaves before the Ctrl+Enter send.
    rtb.SelectedText = vbLf
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter Or Keys.Control))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    ' The expected text is built by hand. Bold becomes #BD1#...#BD0# tokens around "Bold", Mid
    ' from position 5 adds the rest of the body, and the emoticon comes last as ":-)". The
    ' linefeed is not part of the sent text. For a body of "Bold x1" the expected text is
    ' "#BD1#Bold#BD0# x1:-)".
    Dim sSent As String = "#BD1#Bold#BD0#" & Mid(sBody, 5) & ":-)"
    Assert.NotNull(Find(sSent))
    Assert.True(Bubbles(c).Contains(sSent))
    f.Close()
  End Sub

  ' Clicks the button and, on the palette it opens, the label named sLabel.
  Private Shared Sub Palette(ByVal btn As Button, ByVal sLabel As String)
    ' The button's click opens the palette and returns only once a choice is made. The timer
    ' therefore polls every 100 ms for a visible palette, stops, and clicks the label.
    Dim tmr As New Timer With {.Interval = 100}
    AddHandler tmr.Tick, Sub()
                           For Each fo As Form In Application.OpenForms
                             If TypeOf fo Is frmMsgOptions AndAlso fo.Visible Then tmr.Stop() : Invoke(Fixture.Find(fo, sLabel), "OnClick", EventArgs.Empty) : Exit Sub
                           Next
                         End Sub
    tmr.Start()
    btn.PerformClick()
  End Sub

  ' --- the rules and branches they rest on

  <Fact>
  Public Sub ChatDrawsNoBubbleForARemovedMessage()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Keep " & sThread, sThread)
    Dim xSecond As dbPacket = Drop("ben", "Remove " & sThread, sThread)
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    ' Both messages are in the thread, so the Chat shows two bubbles.
    Assert.Equal(2, Bubbles(c).Count)

    Assert.True(Device.Delete("MESSAGE", xSecond.Id).Success)
    Fixture.Pump(300)
    ' The delete notification must not add a bubble, so the count stays at two.
    Assert.Equal(2, Bubbles(c).Count)
    f.Close()
  End Sub

  <Fact>
  Public Sub ChatRaisesMessageReceivedOnceForAnUpdateFromAnotherThread()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Once " & sThread, sThread)
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    ' Pumping before subscribing keeps events from the initial load out of the list.
    Fixture.Pump(300)
    Dim lReceived As New List(Of String)
    AddHandler c.MessageReceived, Sub(sId, xMessage)
                                    ' The handler may run on the worker thread, so the list is
                                    ' locked.
                                    SyncLock lReceived
                                      lReceived.Add(sId)
                                    End SyncLock
                                  End Sub

    ' The switch raises the update on a worker thread, as a server's device does.
    Dim xUpdate As dbPacket = xFirst.Clone("")
    ' A copy of the first message, marked as an update event, stands for the message changing on
    ' the device.
    xUpdate.Value("Event") = "MESSAGEUPDATE"
    Dim t As New Threading.Thread(Sub() Invoke(gDevice, "Raise", xUpdate))
    t.Start()
    ' Join makes the raise finish, and the Pump below lets any work passed back to the UI thread
    ' run.
    t.Join()
    Fixture.Pump(300)
    ' Exactly one notification, carrying the first message's id.
    Assert.Equal(New String() {xFirst.Id}, lReceived.ToArray())
    f.Close()
  End Sub

  <Fact>
  Public Sub ChatDestinationPaintLeavesThePaintGraphicsToItsOwner()
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    Using bmp As New Drawing.Bitmap(100, 20), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
      ' The paint handler gets a Graphics that belongs to the test's bitmap.
      Fire(Mem(c, "pnlDestination"), "OnPaint", New PaintEventArgs(g, New Drawing.Rectangle(0, 0, 100, 20)))
      ' The owner paints on after the handler.
      g.DrawLine(Drawing.Pens.Black, 0, 10, 100, 10)
      ' The line is drawn after the handler. If the handler had disposed the Graphics, DrawLine
      ' would throw. The pixel on the line at row 10 confirms that drawing still works.
      Assert.Equal(Drawing.Color.Black.ToArgb(), bmp.GetPixel(50, 10).ToArgb())
    End Using
    f.Close()
  End Sub

  <Fact>
  Public Sub MessageHistoryFollowsWhatAnOpenChatReadsAndSends()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Read me " & sThread, sThread)
    Dim h As New MessageHistory
    Dim fh As Form = OnForm(h)
    h.Initialize(gDevice)
    CType(Mem(h, "tsMessages"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() RowOf(h, "Read me " & sThread) IsNot Nothing))
    Assert.True(RowOf(h, "Read me " & sThread).DefaultCellStyle.Font.Italic)

    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    Assert.True(WaitFor(Function()
                          Dim r As DataGridViewRow = RowOf(h, "Read me " & sThread)
                          ' A row with no font of its own counts as not italic.
                          Return r IsNot Nothing AndAlso (r.DefaultCellStyle.Font Is Nothing OrElse Not r.DefaultCellStyle.Font.Italic)
                        End Function), "still unread in the list")

    ' Typed into the new Chat's composer, so the text is exactly what was typed.
    Dim rtb As RichTextBox = CType(Mem(Mem(c, "msgCreate"), "rtb"), RichTextBox)
    ' SelectedText inserts at the caret the way typing does, instead of replacing the whole box
    ' through Text.
    rtb.SelectedText = "Reply " & sThread & vbLf
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter Or Keys.Control))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    Assert.True(WaitFor(Function() RowOf(h, "Reply " & sThread) IsNot Nothing), "the sent message is not listed as typed")
    Dim lBubbles As List(Of String) = Bubbles(c)
    lBubbles.Sort()
    ' After sorting, the bubbles are exactly the received message and the reply, with nothing
    ' duplicated.
    Assert.Equal(New String() {"Read me " & sThread, "Reply " & sThread}, lBubbles.ToArray())
    f.Close()
    fh.Close()
  End Sub

  <Fact>
  Public Sub AChatOpenedOnAThreadIsAddressedToTheOtherSideOfIt()
    ' Two thread ids: one started by the other user, and one started by the signed-in user's own
    ' message.
    Dim sThread As String = Guid.NewGuid().ToString(), sOwn As String = Guid.NewGuid().ToString()
    Drop("ben", "Question " & sThread, sThread)
    Dim xAnswer As dbPacket = Device.SendMessage("ben", New dbPacket("Values", "Text=Answer,ThreadMessageId=" & sThread)).Packet
    Device.SendMessage("carla", New dbPacket("Values", "Text=Hello,ThreadMessageId=" & sOwn))
    ' On the thread (a preview's Reply), on the user's own latest message (the Messages window).
    For Each sCase As String() In {New String() {"Message(ThreadMessageId=" & sThread & ")", "ben"}, New String() {"Message", "ben"}, New String() {"Message(ThreadMessageId=" & sOwn & ")", "carla"}}
      Dim lForms As New List(Of Form)
      Common.RunAction(sCase(0), If(sCase(0) = "Message", xAnswer, Nothing))
      ' WindowOf fills lForms, and its first form is closed at the end of each case.
      Dim c As Chat = WindowOf(Of Chat)(lForms)
      ' The wait result is not asserted, because the Equal below reports any wrong or empty
      ' destination.
      WaitFor(Function() c.rtbDestination.Text <> "")
      Assert.Equal(sCase(1), c.rtbDestination.Text)
      lForms(0).Close()
    Next
  End Sub

  <Fact>
  Public Sub ChatInitializedBeforeItIsOnAFormShowsItsHistory()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Early " & sThread, sThread)
    Dim c As New Chat
    ' Initialize runs before the control has a form or handle. The history must still appear once
    ' it is shown.
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    Dim f As Form = OnForm(c)
    Assert.True(Bubbles(c).Contains("Early " & sThread))
    f.Close()
  End Sub

  <Fact>
  Public Sub ComposerRaisesEnterCtrlEnterAndEscapeSeparately()
    Dim m As New ctlMessage3
    Dim lEvents As New List(Of String)
    AddHandler m.EnterPressed, Sub() lEvents.Add("Enter")
    AddHandler m.CtrlEnterPressed, Sub() lEvents.Add("CtrlEnter")
    AddHandler m.EscapePressed, Sub() lEvents.Add("Escape")
    Dim rtb As RichTextBox = CType(Mem(m, "rtb"), RichTextBox)
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter Or Keys.Control))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Escape))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Escape))
    ' Each key pair raises exactly one event of its own kind, in the order pressed.
    Assert.Equal(New String() {"Enter", "CtrlEnter", "Escape"}, lEvents.ToArray())
  End Sub

  <Fact>
  Public Sub PlainEnterDoesNotSendUnlessTheChatSendsOnIt()
    Dim sBody As String = "Not yet " & Guid.NewGuid().ToString()
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), "ben")
    Assert.True(WaitFor(Function() c.rtbDestination.Text = "ben"))
    Dim rtb As RichTextBox = CType(Mem(Mem(c, "msgCreate"), "rtb"), RichTextBox)
    rtb.Text = sBody & vbLf
    rtb.SelectionStart = rtb.TextLength
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    ' By default a plain Enter only adds a line, so nothing is sent.
    Assert.Null(Find(sBody))

    c.SendOnCtrlEnter = True
    Fire(rtb, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    Fire(rtb, "OnKeyUp", New KeyEventArgs(Keys.Enter))
    ' With SendOnCtrlEnter set, the same plain Enter sends the message.
    Assert.NotNull(Find(sBody))
    f.Close()
  End Sub

  <Fact>
  Public Sub ClosingAChatFreesItsThreadWithoutAnError()
    Dim sThread As String = Guid.NewGuid().ToString()
    Dim xFirst As dbPacket = Drop("ben", "Close " & sThread, sThread)
    Dim c As New Chat
    Dim f As Form = OnForm(c)
    c.Initialize(CType(gDevice, UCClient.Interfaces.IDeviceTelephony), xFirst)
    ' The active-thread list is comma-delimited. Searching with commas around the id keeps it from
    ' matching part of another id.
    Assert.True(InStr(m_ActiveThreads, "," & sThread & ",") > 0)

    Dim oErrors As New IO.StringWriter
    Dim oOld As IO.TextWriter = Console.Error
    ' Error output is redirected during the close so that anything written there can be checked.
    ' Finally restores it even if Close throws.
    Console.SetError(oErrors)
    Try
      f.Close()
      Fixture.Pump(100)
    Finally
      Console.SetError(oOld)
    End Try
    Assert.Equal(0, InStr(m_ActiveThreads, "," & sThread & ","))
    ' Closing must write nothing to the error stream.
    Assert.Equal("", oErrors.ToString())
  End Sub

End Class
