''' <summary>
''' Contacts, call history, the call filter, call details, recordings and the call tile, as the
''' program joins them, on the fixture's server (anna 201 signed in) with the rows each test adds.
''' Designer fields and private handlers are reached by name.
''' </summary>
Public Class HistoryContactsTests
  Implements IDisposable

  ''' <summary>
  ''' Shared, so the directory rows below are written once per test run even though each test gets a
  ''' new instance. The rows are created under fixed ids in the server data, so later tests in the
  ''' run still see them.
  ''' </summary>
  Private Shared s_Companies As Boolean
  ''' <summary>
  ''' Every form a test hosts or finds through WindowOf or m_Forms.Add. Dispose closes them all, so
  ''' the next test does not find a window left over from this one.
  ''' </summary>
  Private m_Forms As New List(Of Form)

  Public Sub New()
    ' The constructor runs before every test. Fixture.SignIn only does its work on the first call
    ' and returns at once after that.
    Fixture.SignIn()
    If Not s_Companies Then
      s_Companies = True
      ' 30 directory rows of group H7 (two pages of 25) and two of group H7B.
      For i As Integer = 1 To 30
        ' Format pads both parts. For i = 7 the name is "Zeta 07" and the work number is "0161496"
        ' & "0007" = "01614960007". The padding makes the names sort as 01..30, so page 1 holds
        ' Zeta 01..25 and page 2 holds Zeta 26..30.
        AddCompany("H7C" & i, "Zeta " & Format(i, "00"), "H7", "0161496" & Format(i, "0000"))
      Next
      ' The second group has only two rows. Only the first of them gets a mobile number.
      AddCompany("H7D1", "Yew Lane Surgery", "H7B", "01614960101", "07700900101")
      AddCompany("H7D2", "Yew Tree Inn", "H7B", "01614960102")
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Connections are hung up before the forms go. A call left live by a dialling test would
    ' otherwise still show in the next test's Dialled checks.
    HangupAll()
    For Each f As Form In m_Forms
      f.Dispose()
    Next
  End Sub

  '--- what the windows do

  <Fact>
  Public Sub ContactsSearchesTheDirectoryAndPagesBy25()
    Dim c As New Contacts
    Host(c)
    c.Initialize(New dbFilter("Group=H7"))
    ' Group H7 has 30 rows. The first page shows 25 of them in name order.
    Assert.True(WaitFor(Function() Names(c).Count = 25))
    Assert.Equal("Zeta 01", Names(c)(0))

    ' The designer's navigation button is reached by name through Mem.
    CType(Mem(c, "NavRight"), ToolStripButton).PerformClick()
    Assert.True(WaitFor(Function() Names(c).Count = 5 AndAlso Names(c)(0) = "Zeta 26"))
    ' The extra pump lets any late reply for page 1 arrive. The exact list is then checked, so a
    ' late page 1 reply that overwrote page 2 would fail the test.
    Fixture.Pump(500)
    Assert.Equal({"Zeta 26", "Zeta 27", "Zeta 28", "Zeta 29", "Zeta 30"}, Names(c).ToArray())
  End Sub

  <Fact>
  Public Sub ContactsShowsAnAddressBookContactAndDialsItsNumbers()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "H7Contacts.xml")
    ' A one-contact address book file with a work and a mobile number. The add-in reads it from
    ' the test folder.
    IO.File.WriteAllText(sFile, "<Contacts><Contact><Id>K1</Id><DisplayName>Kite Lab</DisplayName><Telephone><Work>01614960201</Work><Mobile>07700900201</Mobile></Telephone></Contact></Contacts>")
    ' The add-in is loaded from the folder of the program's assembly and kept as Object.
    ' Initialize and Load are therefore called late-bound.
    Dim oBook As Object = Common.CreateNetObjectFrom(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Contacts).Assembly.Location), "addinContacts.dll"), "AddinContacts.ContactsFile")
    oBook.Initialize(New dbPacket("Configuration", "Id=H7BOOK,Name=H7 book,ContactsFile=" & sFile))
    oBook.Load()

    Dim c As New Contacts
    Host(c)
    ' The address book itself is given as the device, with an empty filter. The list shows the
    ' book's one contact.
    c.Initialize(CType(oBook, UCClient.Interfaces.IDevice), New dbFilter)
    Assert.True(WaitFor(Function() Names(c).Count = 1))
    Dim xContact As dbPacket = ContactRow(c, "Kite Lab")

    ' The private ShowAction is invoked by name. The contact window is then polled for by its form
    ' name, because it may not be open yet when the call returns.
    Invoke(c, "ShowAction", xContact)
    Dim fContact As Form = Nothing
    Assert.True(WaitFor(Function()
                          fContact = OpenForm("ContactsFileContact")
                          Return fContact IsNot Nothing
                        End Function))
    Assert.Equal("Kite Lab", fContact.Text)
    fContact.Close()

    ' The menu's Dial item dials the first number; the number submenu dials its own. Both go
    ' through the telephony device, not the address book.
    CType(Mem(c, "mnuContext"), ContextMenuStrip).Tag = xContact
    Invoke(c, "ts_Click", Mem(c, "tsDial"), EventArgs.Empty)
    Assert.True(WaitFor(Function() Dialled("01614960201")))
    ' The line is cleared between the two calls. The second check then sees only the call made
    ' from the number submenu.
    HangupAll()
    ' tsDial_Click is given a menu item whose text is the mobile number, the way an entry of the
    ' number submenu carries its number.
    Invoke(c, "tsDial_Click", New ToolStripMenuItem("07700900201"), EventArgs.Empty)
    Assert.True(WaitFor(Function() Dialled("07700900201")))
  End Sub

  <Fact>
  Public Sub CallHistoryOfTheLineShowsACallMadeInTheProgramLive()
    Dim h As New CallHistory
    Host(h)
    ' Initialized with the signed-in line's device. Fixture call 1001 belongs to that line, so its
    ' row shows once loading is done.
    h.Initialize(gDevice)
    Assert.True(WaitFor(Function() FindCall(h, "1001") >= 0))

    Telephony.MakeCall("01614969999")
    Fixture.Pump(300)
    HangupAll()
    ' Row 0 holds a packet with Open = "Y", checked below, so the newest call is expected at row
    ' 1. The ?. guards against a row whose Tag is not a packet yet while the list refills.
    Assert.True(WaitFor(Function() h.Grid.RowCount > 1 AndAlso CType(h.Grid.Rows(1).Tag, dbPacket)?.Value("DialTel") = "01614969999"))
    Assert.Equal("Y", CType(h.Grid.Rows(0).Tag, dbPacket).Value("Open"))
  End Sub

  <Fact>
  Public Sub CallHistoryByFilterShowsACallMadeInTheProgramLive()
    Dim h As New CallHistory
    Host(h)
    ' A CONNECTION list filtered to device 101, the signed-in line. Its rows are connection
    ' packets, and the call's own fields are nested under CallHistory\.
    h.Initialize("CONNECTION", New dbFilter("DeviceId=101"))
    Assert.True(WaitFor(Function() FindCall(h, "1002") >= 0))

    Telephony.MakeCall("01614968888")
    Fixture.Pump(300)
    HangupAll()
    ' CalledTel is read from the call nested in the connection. A dialled call therefore shows its
    ' number under CallHistory\CalledTel.
    Assert.True(WaitFor(Function() h.Grid.RowCount > 1 AndAlso CType(h.Grid.Rows(1).Tag, dbPacket)?.Value("CallHistory\CalledTel") = "01614968888"))
  End Sub

  <Fact>
  Public Sub CallListOfConnectionsShowsTheCallsDurationOfALiveCall()
    ' This list's fields hold the call's duration (CallHistory\DurationTotal), not the connection's.
    Dim h As New CallHistory
    Host(h)
    ' No filter here, so the wait is only for the first real row to be loaded before the live row
    ' is added.
    h.Initialize("CALLCONNECTION", New dbFilter)
    Assert.True(WaitFor(Function() h.Grid.RowCount > 1 AndAlso h.Grid.Rows(0).Tag IsNot Nothing))

    ' The connection is written straight into the server data on device 999, which no test user
    ' has. Its call's DurationTotal is set to 95, while the connection itself has no duration.
    Dim xValues As New dbPacket("Values", "CallHistoryId=H3LIVE,DeviceId=999,Start=2024-06-07 11:00:00,Direction=I")
    xValues.Value("CallHistory\DurationTotal") = "95"
    Assert.True(gSession.dbSet("CONNECTIONHISTORY", New dbFilter("Id=H3L"), xValues, New dbOptions("CanCreate")).Success)
    ' FindCall = 1 means the new row lands directly under row 0, not somewhere further down the
    ' list.
    Assert.True(WaitFor(Function() FindCall(h, "H3LIVE") = 1))
    ' Column 6 must show the call's 95 seconds, formatted the way the program's translator formats
    ' a duration.
    Assert.Equal(gTranslate.TranslateDuration(95), CStr(h.Grid.Rows(1).Cells(6).Value))
  End Sub

  <Fact>
  Public Sub CallHistoryDialsANumberOnALeftClickOnlyNotOnTheRightClickThatOpensTheMenu()
    Dim h As New CallHistory
    Host(h)
    h.Initialize(gDevice)
    Assert.True(WaitFor(Function() FindCall(h, "1002") >= 0))
    Dim iRow As Integer = FindCall(h, "1002")
    ' DialTel is the number the row would dial. Column 3 is the number column; the internal-call
    ' test below checks it too.
    Dim sTel As String = CType(h.Grid.Rows(iRow).Tag, dbPacket).Value("DialTel")
    ' A press on the number, then the content click that Mono raises for either button.
    For Each b As MouseButtons In {MouseButtons.Right, MouseButtons.Left}
      Invoke(h.Grid, "OnCellMouseDown", New DataGridViewCellMouseEventArgs(3, iRow, 4, 4, New MouseEventArgs(b, 1, 0, 0, 0)))
      Invoke(h.Grid, "OnCellContentClick", New DataGridViewCellEventArgs(3, iRow))
      Fixture.Pump(200)
      ' After the right press no connection to sTel may exist; after the left press one must.
      Assert.Equal(b = MouseButtons.Left, Dialled(sTel))
    Next
  End Sub

  <Fact>
  Public Sub FilterDialogDayChoiceFiltersTheCalls()
    Dim h As New CallHistory
    Host(h)
    ' A CALL list for device 101, so both fixture calls show before the filter is set.
    h.Initialize("CALL", New dbFilter("DeviceId=101"))
    Assert.True(WaitFor(Function() FindCall(h, "1002") >= 0))

    ' 2024-06-03 (call 1001) is a Monday, 2024-06-04 (call 1002) a Tuesday.
    Dim res As dbResult = RunModal("frmCallFilter", Sub(f)
                                                      ' The day combo holds packets. The item with Id "1"
                                                      ' is Monday, which matches DayOfWeek.Monday = 1
                                                      ' checked below.
                                                      Dim cmbDay As ComboBox = CType(f.Controls.Find("cmbDay", True)(0), ComboBox)
                                                      For i As Integer = 0 To cmbDay.Items.Count - 1
                                                        If CType(cmbDay.Items(i), dbPacket).Value("Id") = "1" Then cmbDay.SelectedIndex = i
                                                      Next
                                                      ' Pressing OK closes the modal dialog.
                                                      ' ConfigureFilter can then return its result to
                                                      ' RunModal.
                                                      CType(f.Controls.Find("OK", True)(0), Button).PerformClick()
                                                    End Sub, Function() h.ConfigureFilter("", Nothing))
    Assert.True(res.Success)
    ' The chosen day is kept in the list's filter as the Day value "1".
    Assert.Equal("1", CStr(h.Filter.Value("Day")))
    Assert.True(WaitFor(Function() FindCall(h, "1001") >= 0 AndAlso FindCall(h, "1002") < 0), "not only Monday's call 1001 shown: the server must select by the filter's Day")
    ' Only rows whose packet has a CallId are calls. The header row and other rows are skipped.
    For Each r As DataGridViewRow In h.Grid.Rows
      Dim xRow As dbPacket = TryCast(r.Tag, dbPacket)
      If xRow IsNot Nothing AndAlso Len(xRow.Value("CallId")) > 0 Then Assert.Equal(DayOfWeek.Monday, CDate(xRow.Value("Start")).DayOfWeek)
    Next
  End Sub

  <Fact>
  Public Sub ShowCallShowsTheStartOfTheCallAndItsConnections()
    ' The call window is opened for fixture call 1001 with no owner. It is found by its form name.
    Common.ShowCall("1001", Nothing)
    Dim f As Form = Nothing
    Assert.True(WaitFor(Function()
                          f = OpenForm("frmCall")
                          Return f IsNot Nothing
                        End Function))
    ' The window joins m_Forms so Dispose closes it even when an assert below fails.
    m_Forms.Add(f)
    Fixture.Pump(200)
    ' A VB date literal does not depend on the culture. The expected texts use the same "G" and
    ' "t" formats as the window, so the test holds under any culture.
    Dim dStart As Date = #6/3/2024 9:12:05 AM#
    Assert.Equal(Format(dStart, "G"), CType(Mem(f, "txtStart"), Label).Text)
    Dim grdConnections As DataGridView = CType(Mem(f, "Grid"), DataGridView)
    Assert.Equal(Format(dStart, "t"), CStr(grdConnections.Rows(0).Cells(1).Value))
    ' The caller label shows call 1001's CallerTel, the external number, not a contact name.
    Assert.Equal("01632960001", CType(Mem(f, "txtCaller"), Label).Text)
  End Sub

  <Fact>
  Public Sub PlayRecordingDecryptsTheFirstRecordedConnectionAndKeepsTheDecryptedFile()
    ' Call H7REC: an encrypted recording (in its date folder) and, later, a plain WAV.
    Dim aWav() As Byte = Wave(6000)
    Dim sFolder As String = IO.Path.Combine(Fixture.Folder, "Recordings")
    IO.Directory.CreateDirectory(IO.Path.Combine(sFolder, "D20240607"))
    ' The encrypted recording sits in a per-day subfolder under the server's RecordingPath. The
    ' plain WAV of the later connection sits directly in the folder.
    IO.File.WriteAllBytes(IO.Path.Combine(sFolder, "D20240607", "20240607 1000 - 201 - 0999.vaw"), EncryptData(aWav, "h7secret"))
    IO.File.WriteAllBytes(IO.Path.Combine(sFolder, "20240607 1005 - 202 - 0999.wav"), aWav)
    ' Two connections of one call. The earlier one is encrypted with a password; the later one has
    ' none.
    AddHistory("H7R1", "H7REC", "2024-06-07 10:00:00", "20240607 1000 - 201 - 0999.vaw", "h7secret")
    AddHistory("H7R2", "H7REC", "2024-06-07 10:05:00", "20240607 1005 - 202 - 0999.wav", "")

    ' PlayRecording is expected to open the player before it returns, so the form is looked up at
    ' once without waiting.
    Common.PlayRecording("H7REC")
    Dim f As frmPlayer = CType(OpenForm("frmPlayer"), frmPlayer)
    Assert.NotNull(f)
    m_Forms.Add(f)
    ' The media player control is the wmp field of the player window's Player member. It is
    ' reached through two Mem calls.
    Dim wmp As AxWMPLib.AxWindowsMediaPlayer = CType(Mem(Mem(f, "Player"), "wmp"), AxWMPLib.AxWindowsMediaPlayer)
    ' The decrypted copy goes under the local application data folder. Its name is the recording's
    ' file name with ".wav" added.
    Dim sWav As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Recordings", "20240607 1000 - 201 - 0999.vaw.wav")
    Assert.Equal(sWav, wmp.URL)
    Assert.Equal(WMPLib.WMPPlayState.wmppsPlaying, wmp.playState)
    ' The copy must equal the source WAVE byte for byte, header included. This shows that all data
    ' blocks were decrypted with their own keys.
    Assert.Equal(aWav, IO.File.ReadAllBytes(sWav))

    ' Played again, the decrypted file is neither deleted nor decrypted anew.
    IO.File.AppendAllText(sWav, "kept")
    f.PlayCall("H7REC")
    Assert.Equal(sWav, wmp.URL)
    ' The file is 4 bytes longer than the WAVE. Had the second play rewritten or recreated the
    ' copy, it would be back to aWav.Length.
    Assert.Equal(aWav.Length + 4, CInt(New IO.FileInfo(sWav).Length))
  End Sub

  <Fact>
  Public Sub CallTileShowsTheCallsPartiesAndFollowsItsState()
    Telephony.MakeCall("202")
    ' The tile needs a live call on the line to show, so the dial is waited for first.
    Assert.True(WaitFor(Function() Dialled("202")))
    ' The tile class is fetched from the program's assembly by name and then used late-bound.
    Dim t As Type = GetType(Contacts).Assembly.GetType("FenviLor.CallItem")
    Dim c As Object = Activator.CreateInstance(t)
    Host(CType(c, Control), 200, 80)
    ' The tile picks the line's live CALL through the filter on device 101. It names each party as
    ' extension and name.
    Assert.True(c.Initialize("CALL", New dbFilter("DeviceId=101")))
    Assert.Equal("201 Anna Berg", Mem(c, "txtCaller").Text)
    Assert.Equal("202 Ben Carter", Mem(c, "txtCalled").Text)

    ' The far end answers: the tile hears it from the monitor's thread and redraws.
    Drop("<Answer><Extension>202</Extension></Answer>")
    Assert.True(WaitFor(Function() Mem(c, "txtState").Text = "Connected"))

    ' Redrawing does not move the duration on.
    c.DurationTotal = 100
    c.Redraw()
    c.Redraw()
    Assert.Equal("00:01:40", Mem(c, "txtDuration").Text)
  End Sub

  <Fact>
  Public Sub ContactsWindowSearchesTheDirectoryAndTheLinkedAddressBooksFromItsBox()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "H14Contacts.xml")
    IO.File.WriteAllText(sFile, "<Contacts><Contact><Id>B1</Id><DisplayName>Zeta Books</DisplayName><Telephone><Work>01614960301</Work></Telephone></Contact><Contact><Id>B2</Id><DisplayName>Yew Garden</DisplayName></Contact></Contacts>")
    Dim oBook As Object = Common.CreateNetObjectFrom(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Contacts).Assembly.Location), "addinContacts.dll"), "AddinContacts.ContactsFile")
    oBook.Initialize(New dbPacket("Configuration", "Id=H14BOOK,Name=H14 book,ContactsFile=" & sFile))
    oBook.Load()
    ' Registering the book links it to the program's accounts. The Contacts window's address-book
    ' source can then list it.
    UCClient.AccountManagement.Register(oBook)

    ' The action opens the Contacts window. WindowOf finds it and adds its form to m_Forms.
    Common.RunAction("Open(Contacts)", Nothing)
    Dim c As Contacts = WindowOf(Of Contacts)(m_Forms)
    Assert.True(WaitFor(Function() Names(c).Count = 25))
    Dim ts As ToolStrip = Bar(c)
    Dim txtSearch As ToolStripTextBox = CType(ts.Items("txtSearch"), ToolStripTextBox)
    txtSearch.Text = "Zeta 2"
    ' Enter is played into the inner TextBox's OnKeyDown, where the search starts.
    Invoke(txtSearch.TextBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    ' "Zeta 2" matches Zeta 20..29, ten rows on one page. "Zeta 02" is not matched because of the
    ' 0 after the space.
    Assert.True(WaitFor(Function() String.Join(",", Names(c)) = "Zeta 20,Zeta 21,Zeta 22,Zeta 23,Zeta 24,Zeta 25,Zeta 26,Zeta 27,Zeta 28,Zeta 29"))

    ' The address books: one group per linked book, searched by the same text.
    txtSearch.Text = "Zeta"
    ' Index 1 of the source combo switches to the address books. The search text stays "Zeta".
    CType(ts.Items("cmbSource"), ToolStripComboBox).SelectedIndex = 1
    Assert.True(WaitFor(Function() Names(c).Contains("Zeta Books")))
    ' The book's second contact has no "Zeta" in its name, so it must not be listed.
    Assert.DoesNotContain("Yew Garden", Names(c))
    Assert.NotNull(ContactRow(c, "Zeta Books"))
    ' A row from a book carries that book's Id as DeviceId. The program uses this to show or dial
    ' the row.
    Assert.Equal("H14BOOK", ContactRow(c, "Zeta Books").Value("DeviceId"))
  End Sub

  <Fact>
  Public Sub ContactsWindowAddressBooksShowTheDirectoryAsTheSharedBookAndBookContactsByTheirShownName()
    Dim sFile As String = IO.Path.Combine(Fixture.Folder, "H15Contacts.xml")
    IO.File.WriteAllText(sFile, "<Contacts><Contact><Id>F1</Id><FirstName>Yara</FirstName><LastName>Yewdale</LastName></Contact></Contacts>")
    Dim oBook As Object = Common.CreateNetObjectFrom(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Contacts).Assembly.Location), "addinContacts.dll"), "AddinContacts.ContactsFile")
    oBook.Initialize(New dbPacket("Configuration", "Id=H15BOOK,Name=H15 book,ContactsFile=" & sFile))
    oBook.Load()
    UCClient.AccountManagement.Register(oBook)
    ' Standard error is captured while the window works. Any message containing "cast" fails the
    ' test after the Finally.
    Dim wOld As IO.TextWriter = Console.Error
    Dim wErrors As New IO.StringWriter
    Console.SetError(wErrors)
    Try
      Common.RunAction("Open(Contacts)", Nothing)
      Dim c As Contacts = WindowOf(Of Contacts)(m_Forms)
      Dim ts As ToolStrip = Bar(c)
      ' The directory is the device's shared address book; a book contact is found by the name it
      ' shows (FirstName LastName).
      ts.Items("txtSearch").Text = "Yew"
      ' The search text is set before the source changes. Switching the source to the books
      ' searches with "Yew" at once.
      CType(ts.Items("cmbSource"), ToolStripComboBox).SelectedIndex = 1
      Assert.True(WaitFor(Function() Names(c).Contains("Yew Tree Inn") AndAlso Names(c).Contains("Yara Yewdale")))
      Dim sShared As String = ""
      For Each r As DataGridViewRow In CType(Mem(c, "grdResults"), DataGridView).Rows
        ' The group row labelled "Shared Address Book" carries the signed-in device's packet. Its
        ' Id must equal gDevice.Id.
        If r.Cells(2).Value = "Shared Address Book" Then sShared = CType(r.Tag, dbPacket).Id
      Next
      Assert.Equal(gDevice.Id, sShared)
      ' Directory rows found through the books view belong to the shared book, so their DeviceId
      ' is the signed-in device's Id.
      Assert.Equal(gDevice.Id, ContactRow(c, "Yew Tree Inn").Value("DeviceId"))

      Invoke(c, "ShowAction", ContactRow(c, "Yew Tree Inn"))
      Dim fContact As Form = OpenForm("DeviceContact")
      Assert.Equal("Yew Tree Inn", fContact.Text)
      fContact.Close()
    Finally
      ' Standard error is restored in Finally. A failing assert must not leave later tests writing
      ' into the captured writer.
      Console.SetError(wOld)
    End Try
    Assert.DoesNotContain("cast", wErrors.ToString())
  End Sub

  <Fact>
  Public Sub PeerCallHistoryShowsTheOtherPartyAndFiltersThePeersCallsThroughItsFilterButton()
    ' Ben's (user 2) inbound call and his internal call to 203.
    Dim xValues As New dbPacket("Values", "CallHistoryId=H14CALL,UserId=2,DeviceId=102,Start=2024-06-06 09:00:00,Direction=I")
    ' The call's own Direction is set as well as the connection's, since the filter below selects
    ' calls by direction.
    xValues.Value("CallHistory\Direction") = "I"
    Assert.True(gSession.dbSet("CONNECTIONHISTORY", New dbFilter("Id=H14B"), xValues, New dbOptions("CanCreate")).Success)
    ' An internal call of user 2 from 202 to 203. The other party is the called number.
    xValues = New dbPacket("Values", "CallHistoryId=H14INT,UserId=2,DeviceId=102,Start=2024-06-06 10:00:00,Direction=N,ContactTel=202,CallerContact\Tel=202,CallHistory\CalledTel=203")
    Assert.True(gSession.dbSet("CONNECTIONHISTORY", New dbFilter("Id=H14N"), xValues, New dbOptions("CanCreate")).Success)

    ' The presence list's History action on ben's row.
    Common.RunAction("OtherHistory(,Name=Carter, Ben)", New dbPacket("Peer", "Filter\UserId=2"))
    Dim h As CallHistory = WindowOf(Of CallHistory)(m_Forms)
    Assert.Equal(QT("Call history") & ": Carter, Ben", h.FindForm().Text)
    Assert.True(WaitFor(Function() FindCall(h, "H14INT") >= 0))
    ' Call 1001 belongs to user 1, so the peer's history must not show it.
    Assert.True(FindCall(h, "1001") < 0)
    ' Ben called 203: the other party is the called one.
    Assert.StartsWith("203 ", CStr(h.Grid.Rows(FindCall(h, "H14INT")).Cells(4).Value))

    Dim tsFilter As ToolStripItem = Bar(h).Items("tsFilter")
    ' Every row drawn from here on: the filter's load without the peer's fields must not be drawn.
    Dim lDrawn As New List(Of DataGridViewRow)
    ' Every row added after this point is recorded. The assert below can then catch a row that was
    ' drawn and removed again.
    AddHandler h.Grid.RowsAdded, Sub(s, e) lDrawn.Add(h.Grid.Rows(e.RowIndex))
    RunModal("frmCallFilter", Sub(f)
                                Dim cmbDirection As ComboBox = CType(f.Controls.Find("cmbDirection", True)(0), ComboBox)
                                For i As Integer = 0 To cmbDirection.Items.Count - 1
                                  If CType(cmbDirection.Items(i), dbPacket).Value("Id") = "I" Then cmbDirection.SelectedIndex = i
                                Next
                                CType(f.Controls.Find("OK", True)(0), Button).PerformClick()
                              End Sub, Function()
                                         ' The tool bar's filter button opens the dialog modally.
                                         ' The lambda returns True only to give RunModal a value.
                                         tsFilter.PerformClick()
                                         Return True
                                       End Function)
    Assert.True(WaitFor(Function() FindCall(h, "H14CALL") >= 0 AndAlso FindCall(h, "H14INT") < 0))
    Fixture.Pump(500)
    ' No drawn row may be user 1's call 1001. A reload that lost the peer's UserId would have
    ' drawn it for a moment.
    Assert.DoesNotContain(lDrawn, Function(r) TypeOf r.Tag Is dbPacket AndAlso CStr(CType(r.Tag, dbPacket).Value("CallId")) = "1001")
    For Each r As DataGridViewRow In h.Grid.Rows
      Dim xRow As dbPacket = TryCast(r.Tag, dbPacket)
      ' After the filter, every call row must be inbound.
      If xRow IsNot Nothing AndAlso Len(xRow.Value("CallId")) > 0 Then Assert.Equal("I", CStr(xRow.Value("Direction")))
    Next
  End Sub

  <Fact>
  Public Sub ContactsWindowShowsADirectoryContactFromItsMenu()
    Common.RunAction("Open(Contacts)", Nothing)
    Dim c As Contacts = WindowOf(Of Contacts)(m_Forms)
    ' The directory row is waited for by name, since the window loads asynchronously.
    Assert.True(WaitFor(Function() ContactRow(c, "Acme Tools Ltd") IsNot Nothing))
    ' The device the program asks for the row's DeviceId ("#"); with none it shows a modal "Could not show".
    Assert.NotNull(AccountManagementGlobal.GetDevice(ContactRow(c, "Acme Tools Ltd").Value("DeviceId")))
    ' A right press on the name opens no contact, though Mono raises the content click for it too.
    Dim grd As DataGridView = CType(Mem(c, "grdResults"), DataGridView)
    For Each r As DataGridViewRow In grd.Rows
      If r.Tag Is ContactRow(c, "Acme Tools Ltd") Then
        ' Column 2 holds the name. A right press followed by the content click must open no
        ' contact window.
        Invoke(grd, "OnCellMouseDown", New DataGridViewCellMouseEventArgs(2, r.Index, 4, 4, New MouseEventArgs(MouseButtons.Right, 1, 0, 0, 0)))
        Invoke(grd, "OnCellContentClick", New DataGridViewCellEventArgs(2, r.Index))
      End If
    Next
    Assert.Null(OpenForm("DeviceContact"))
    CType(Mem(c, "mnuContext"), ContextMenuStrip).Tag = ContactRow(c, "Acme Tools Ltd")
    ' The menu's Show contact item opens the contact window before returning, so it is looked up
    ' at once.
    Invoke(c, "ts_Click", Mem(c, "tsShowContact"), EventArgs.Empty)
    Dim fContact As Form = OpenForm("DeviceContact")
    Assert.Equal("Acme Tools Ltd", fContact?.Text)
    fContact.Close()
  End Sub

  '--- the rules they rest on

  <Fact>
  Public Sub NewSearchWhileOnPage2ShowsOnlyTheNewResultsFromPage1()
    Dim c As New Contacts
    Host(c)
    ' Group H7 first, then page 2 with 5 rows.
    c.Initialize(New dbFilter("Group=H7"))
    Assert.True(WaitFor(Function() Names(c).Count = 25))
    CType(Mem(c, "NavRight"), ToolStripButton).PerformClick()
    Assert.True(WaitFor(Function() Names(c).Count = 5))

    ' A new filter while on page 2 must search from page 1. H7B has only two rows, so a search
    ' that stayed on page 2 would show none.
    c.Initialize(New dbFilter("Group=H7B"))
    Assert.True(WaitFor(Function() Names(c).Count = 2))
    Fixture.Pump(500)
    Assert.Equal({"Yew Lane Surgery", "Yew Tree Inn"}, Names(c).ToArray())
    ' The page box goes back to "1" along with the new results.
    Assert.Equal("1", CType(Mem(c, "NavPage"), ToolStripTextBox).Text)
  End Sub

  <Fact>
  Public Sub PagingWhileTheSearchRunsShowsOnlyTheNewPage()
    Dim c As New Contacts
    Host(c)
    c.Initialize(New dbFilter("Group=H7"))
    ' Page 2 is chosen before page 1's result has been shown.
    CType(Mem(c, "NavRight"), ToolStripButton).PerformClick()
    Assert.True(WaitFor(Function() Names(c).Contains("Zeta 30")))
    Fixture.Pump(500)
    Assert.Equal({"Zeta 26", "Zeta 27", "Zeta 28", "Zeta 29", "Zeta 30"}, Names(c).ToArray())
  End Sub

  <Fact>
  Public Sub RightClickOnARowWithoutAContactOpensNoMenuAndReportsNoError()
    Dim c As New Contacts
    Host(c)
    ' A group with no rows, so the grid shows its "(Not found)" row.
    c.Initialize(New dbFilter("Group=H7NONE"))
    Dim grd As DataGridView = CType(Mem(c, "grdResults"), DataGridView)
    Dim iNotFound As Integer = -1
    Assert.True(WaitFor(Function()
                          For Each r As DataGridViewRow In grd.Rows
                            If CStr(r.Cells(2).Value) = "(Not found)" Then iNotFound = r.Index
                          Next
                          ' The placeholder's index must be above 0, below the row the grid puts
                          ' first.
                          Return iNotFound > 0
                        End Function))
    Dim mnuContext As ContextMenuStrip = CType(Mem(c, "mnuContext"), ContextMenuStrip)
    Dim wOld As IO.TextWriter = Console.Error
    Dim wErrors As New IO.StringWriter
    Console.SetError(wErrors)
    Try
      ' A right click on the placeholder must neither open the menu nor write an error to standard
      ' error.
      Invoke(grd, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(2, iNotFound, 5, 5, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)))
      Assert.False(mnuContext.Visible)
    Finally
      Console.SetError(wOld)
      ' The menu is closed in Finally in case it did open, so it does not stay up into the next
      ' test.
      mnuContext.Close()
    End Try
    Assert.Equal("", wErrors.ToString())
  End Sub

  <Fact>
  Public Sub CallHistoryWindowShowsTheLinesInternalCallWithTheOtherExtensionToDial()
    ' Call 1002 is an internal call from this line (201) to 202.
    Common.RunAction("Open(CallHistory)", Nothing)
    ' Opened through the action, the history is that of the signed-in line.
    Dim h As CallHistory = WindowOf(Of CallHistory)(m_Forms)
    Assert.True(WaitFor(Function() FindCall(h, "1002") >= 0))
    Dim r As DataGridViewRow = h.Grid.Rows(FindCall(h, "1002"))
    ' For this internal call the number column and DialTel both hold the other extension, 202, not
    ' the line's own 201.
    Assert.Equal("202", CStr(r.Cells(3).Value))
    Assert.Equal("202", CType(r.Tag, dbPacket).Value("DialTel"))
  End Sub

  '--- helpers

  Private Shared ReadOnly Property Telephony As UCClient.Interfaces.IDeviceTelephony
    Get
      ' The signed-in device as its telephony interface. CType throws if the device does not
      ' implement it.
      Return CType(gDevice, UCClient.Interfaces.IDeviceTelephony)
    End Get
  End Property

  ''' <summary>
  ''' Writes a directory row with CanCreate under a fixed id. The mobile is only set when given, so
  ''' rows without one have no Telephone\Mobile value at all.
  ''' </summary>
  Private Shared Sub AddCompany(ByVal sId As String, ByVal sName As String, ByVal sGroup As String, ByVal sWork As String, Optional ByVal sMobile As String = "")
    Dim xValues As New dbPacket("Values")
    xValues.Value("DisplayName") = sName
    xValues.Value("Group") = sGroup
    xValues.Value("Telephone\Work") = sWork
    If Len(sMobile) > 0 Then xValues.Value("Telephone\Mobile") = sMobile
    Assert.True(gSession.dbSet("COMPANY", New dbFilter("Id=" & sId), xValues, New dbOptions("CanCreate")).Success)
  End Sub

  ''' <summary>A finished connection of call sCallId on a device of no test user, with its recording.</summary>
  Private Shared Sub AddHistory(ByVal sId As String, ByVal sCallId As String, ByVal sStart As String, ByVal sFilename As String, ByVal sPassword As String)
    ' The connection is on device 999, outside every test user's history. Its call is marked as
    ' recorded.
    Dim xValues As New dbPacket("Values")
    xValues.Value("CallHistoryId") = sCallId
    xValues.Value("DeviceId") = "999"
    xValues.Value("Start") = sStart
    xValues.Value("Direction") = "I"
    xValues.Value("Filename") = sFilename
    ' Only an encrypted recording gets a password. The plain WAV's connection leaves the field
    ' unset.
    If Len(sPassword) > 0 Then xValues.Value("Password") = sPassword
    xValues.Value("CallHistory\Start") = sStart
    xValues.Value("CallHistory\Recorded") = "1"
    Assert.True(gSession.dbSet("CONNECTIONHISTORY", New dbFilter("Id=" & sId), xValues, New dbOptions("CanCreate")).Success)
  End Sub

  ''' <summary>An 8 kHz 8-bit mono RIFF WAVE of n samples.</summary>
  Private Shared Function Wave(ByVal n As Integer) As Byte()
    Dim ms As New IO.MemoryStream
    Dim w As New IO.BinaryWriter(ms)
    ' The RIFF size counts everything after its own 8 bytes: 4 for "WAVE", 24 for the fmt chunk
    ' and 8 for the data chunk header, plus n. For n = 6000 that is 6036.
    w.Write(Text.Encoding.ASCII.GetBytes("RIFF")) : w.Write(36 + n) : w.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
    ' PCM format 1, one channel, 8000 samples/s, 8000 bytes/s, 1-byte blocks and 8 bits per
    ' sample.
    w.Write(16) : w.Write(CShort(1)) : w.Write(CShort(1)) : w.Write(8000) : w.Write(8000) : w.Write(CShort(1)) : w.Write(CShort(8))
    w.Write(Text.Encoding.ASCII.GetBytes("data")) : w.Write(n)
    For i As Integer = 0 To n - 1
      ' 8-bit WAVE samples are unsigned around 128. 128 ± 60 stays within 68..188, so CByte never
      ' overflows.
      w.Write(CByte(128 + 60 * Math.Sin(i / 3.0)))
    Next
    Return ms.ToArray()
  End Function

  ''' <summary>The WAVE with its data chunk (from byte 44) in the recordings' RC4 form: each 4096-byte
  ''' block under its own key (the project's Rc4, which is its own inverse).</summary>
  Private Shared Function EncryptData(ByVal aWav() As Byte, ByVal sPassword As String) As Byte()
    ' The copy is encrypted, so the caller's aWav stays plain for the byte comparison after
    ' decryption.
    Dim aOut() As Byte = CType(aWav.Clone(), Byte())
    Dim aKey() As Byte = Text.Encoding.ASCII.GetBytes(sPassword)
    Dim oRc4 As New Rc4
    ' Encryption starts after the 44-byte header, so the header stays plain.
    For i As Integer = 44 To aOut.Length - 1
      ' The key is reset at the start of each 4096-byte block with the block's number. Byte 44
      ' starts block 0 and byte 4140 block 1, so 6000 data bytes use blocks 0 and 1.
      If (i - 44) Mod 4096 = 0 Then oRc4.Rc4InitKey(aKey, (i - 44) \ 4096)
      aOut(i) = oRc4.Rc4Crypt(aOut(i))
    Next
    Return aOut
  End Function

  ''' <summary>The contacts shown, in grid order (header, placeholder and spacer rows left out).</summary>
  Private Shared Function Names(ByVal c As Contacts) As List(Of String)
    Dim lNames As New List(Of String)
    ' Rows with no packet, or whose packet has Open set (the group header rows), are not contacts.
    For Each r As DataGridViewRow In CType(Mem(c, "grdResults"), DataGridView).Rows
      Dim xTag As dbPacket = TryCast(r.Tag, dbPacket)
      If xTag IsNot Nothing AndAlso Len(xTag.Value("Open")) = 0 Then lNames.Add(xTag.Value("DisplayName"))
    Next
    Return lNames
  End Function

  Private Shared Function ContactRow(ByVal c As Contacts, ByVal sName As String) As dbPacket
    For Each r As DataGridViewRow In CType(Mem(c, "grdResults"), DataGridView).Rows
      Dim xTag As dbPacket = TryCast(r.Tag, dbPacket)
      ' Returns the first row with that display name, or Nothing. Several tests poll it until the
      ' row appears.
      If xTag IsNot Nothing AndAlso xTag.Value("DisplayName") = sName Then Return xTag
    Next
    Return Nothing
  End Function

  ''' <summary>The tool bar of the window that holds the control.</summary>
  Private Shared Function Bar(ByVal ctl As Control) As ToolStrip
    ' The tool bar is looked for among the control's siblings, so ctl must already sit in a
    ' parent.
    For Each c As Control In ctl.Parent.Controls
      If TypeOf c Is ToolStrip Then Return CType(c, ToolStrip)
    Next
    Return Nothing
  End Function

  Private Shared Function FindCall(ByVal h As CallHistory, ByVal sCallId As String) As Integer
    ' Returns the grid index of the call's row, or -1. This lets tests check both presence (>= 0)
    ' and exact position (= 1).
    For i As Integer = 0 To h.Grid.RowCount - 1
      Dim xTag As dbPacket = TryCast(h.Grid.Rows(i).Tag, dbPacket)
      If xTag IsNot Nothing AndAlso xTag.Value("CallId") = sCallId Then Return i
    Next
    Return -1
  End Function

  ''' <summary>True when the line has a connection to that number.</summary>
  Private Shared Function Dialled(ByVal sTel As String) As Boolean
    ' A dial counts once the device's Connections packet holds a connection with that remote
    ' number.
    For Each xConn As dbPacket In CType(gDevice.GetProperty("Connections"), dbPacket).SubPackets
      If xConn.Value("RemoteTel") = sTel Then Return True
    Next
    Return False
  End Function

  Private Shared Sub HangupAll()
    ' At most five rounds of hanging up "*", each followed by a pump so the connection list can
    ' update. A connection that never clears cannot hold the test forever.
    For i As Integer = 1 To 5
      If Len(Telephony.GetConnectionId("*")) = 0 Then Exit For
      Telephony.Hangup("*")
      Fixture.Pump(100)
    Next
  End Sub

  Private Shared Function OpenForm(ByVal sName As String) As Form
    ' The first open form with that Name, or Nothing. Callers poll it while a window may still be
    ' opening.
    For Each f As Form In Application.OpenForms
      If f.Name = sName Then Return f
    Next
    Return Nothing
  End Function

  ''' <summary>Runs fOpen, which shows a modal form named sName, and fScript on that form once shown.</summary>
  Private Shared Function RunModal(Of T)(ByVal sName As String, ByVal fScript As Action(Of Form), ByVal fOpen As Func(Of T)) As T
    ' A WinForms timer ticks on the UI thread, also inside the message loop of a modal dialog. It
    ' can therefore reach the dialog that fOpen is blocked on.
    Dim tmScript As New Timer With {.Interval = 200}
    Dim exFailed As Exception = Nothing
    AddHandler tmScript.Tick, Sub()
                                Dim f As Form = OpenForm(sName)
                                If f Is Nothing Then Exit Sub
                                ' The timer stops at the first tick that finds the form, so the
                                ' script runs once.
                                tmScript.Stop()
                                Try
                                  fScript(f)
                                Catch ex As Exception
                                  exFailed = ex
                                  ' A failing script closes the form, so fOpen returns instead of
                                  ' waiting on a dialog that nobody closes.
                                  f.Close()
                                End Try
                              End Sub
    tmScript.Start()
    Dim result As T = fOpen()
    tmScript.Dispose()
    ' The script's exception is thrown again after fOpen has returned, wrapped with its message,
    ' so the test fails with that cause.
    If exFailed IsNot Nothing Then Throw New Exception(exFailed.Message, exFailed)
    Return result
  End Function

  Private Function Host(ByVal ctl As Control, Optional ByVal nWidth As Integer = 600, Optional ByVal nHeight As Integer = 420) As Form
    ' A plain form that the control fills. It is shown so handles and layout exist before the test
    ' drives it.
    Dim f As New Form
    f.ClientSize = New Drawing.Size(nWidth, nHeight)
    ctl.Dock = DockStyle.Fill
    f.Controls.Add(ctl)
    f.Show()
    m_Forms.Add(f)
    ' The pump lets the control's queued start-up work run. The form joins m_Forms so Dispose
    ' closes it.
    Fixture.Pump(100)
    Return f
  End Function


End Class
