''' <summary>
''' The presence windows as the program joins them: PresenceList, PresenceView, Presence,
''' frmSelectPeers, SessionStatus and frmAgent, on the fixture's users (anna 201 is signed in, ben 202,
''' carla 203 with no department) and on state changes dropped into the device's drop folder.
''' The controls' own handlers are reached through the events they handle (protected On... methods)
''' or, for private handlers the test cannot trigger otherwise, by name.
''' </summary>
Public Class PresenceTests
  Implements IDisposable

  ''' <summary>
  ''' Every form made by Host is kept here so that Dispose can close it after the test, and no
  ''' hosted control outlives its test.
  ''' </summary>
  Private m_Forms As New List(Of Form)

  ''' <summary>
  ''' xUnit builds a new instance for each test, so this runs before every test: it signs in, then
  ''' calls Reset so that each test starts with idle lines and user 2 in the fixture state.
  ''' </summary>
  Public Sub New()
    Fixture.SignIn()
    Reset()
  End Sub

  ''' <summary>
  ''' Forms are disposed before the second Reset, so the next test finds the same state that the
  ''' constructor sets up.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    For Each f As Form In m_Forms
      f.Dispose()
    Next
    Reset()
  End Sub

  '--- helpers


  Private Function Host(ByVal ctl As Control, Optional ByVal nWidth As Integer = 520, Optional ByVal nHeight As Integer = 420) As Form
    ' The control fills a new form of the given client size, for example 520 by 420. The form is
    ' shown and recorded for Dispose, and the pump of 100 ms lets the form's show and layout run
    ' before the test uses the control.
    Dim f As New Form
    f.ClientSize = New Drawing.Size(nWidth, nHeight)
    ctl.Dock = DockStyle.Fill
    f.Controls.Add(ctl)
    f.Show()
    m_Forms.Add(f)
    Fixture.Pump(100)
    Return f
  End Function

  ''' <summary>A row of the server's table as it is now.</summary>
  Private Shared Function Row(ByVal sTable As String, ByVal sId As String) As dbPacket
    ' The row is read from the server each time, not from any control's copy. It is filtered by
    ' Id, and only the first entity of the result is used.
    Return gSession.dbGet(sTable, New dbFilter("Id", sId)).FirstEntity
  End Function

  ''' <summary>
  ''' This is a plain CType cast, so an object that does not implement IDeviceTelephony throws
  ''' InvalidCastException here.
  ''' </summary>
  Private Shared Function Telephony(ByVal o As Object) As Interfaces.IDeviceTelephony
    Return CType(o, Interfaces.IDeviceTelephony)
  End Function

  ''' <summary>The lines idle and ben back to his fixture state.</summary>
  Private Shared Sub Reset()
    ' At most three hangups of any connection ("*") happen per reset. The loop stops as soon as
    ' GetConnectionId("*") returns an empty string, so an idle line costs no hangup.
    For n As Integer = 1 To 3
      If Telephony(gDevice).GetConnectionId("*") = "" Then Exit For
      Telephony(gDevice).Hangup("*")
    Next
    ' Tests place calls to devices 102 and 103. A device still ringing gets a dropped Hangup for
    ' the extension built from "2" and the id's last two digits, so device "103" becomes extension
    ' "203".
    For Each sId As String In New String() {"102", "103"}
      If UCase(Row("DEVICE", sId).Value("State")) = "RINGING" Then Drop("<Hangup><Extension>2" & Right(sId, 2) & "</Extension></Hangup>")
    Next
    ' The four presence fields of user 2 are joined and compared with one string. Any difference,
    ' for example State HELD or DndState ON, drops the full fixture presence back: ONHOOK,
    ' AVAILABLE, DND OFF and an empty absence text.
    Dim xBen As dbPacket = Row("USER", "2")
    If xBen.Value("State") & xBen.Value("UserState") & xBen.Value("DndState") & xBen.Value("AbsenceText") <> "ONHOOKAVAILABLEOFF" Then
      Drop("<Presence><User>ben</User><State>ONHOOK</State><UserState>AVAILABLE</UserState><DndState>OFF</DndState><AbsenceText></AbsenceText></Presence>")
    End If
    ' This gives the dropped packets time to be processed before the test reads any state.
    Fixture.Pump(100)
  End Sub

  ''' <summary>The lines of a device's log that start with sWhat (MakeCall, Deflect, ...).</summary>
  Private Shared Function LogCount(ByVal oDevice As Object, ByVal sWhat As String) As Integer
    ' The device is passed As Object, so GetProperty is late-bound. A line counts when its Data
    ' starts with sWhat. This is a prefix match: "MakeCall" counts calls to any number, while
    ' "MakeCall 202" counts only calls to 202.
    Dim n As Integer = 0
    For Each x As dbPacket In CType(oDevice.GetProperty("Log"), dbPacket).SubPackets
      If CStr(x.Value("Data")).StartsWith(sWhat) Then n += 1
    Next
    Return n
  End Function

  ''' <summary>Runs act on the modal dialog named sName once it is open.</summary>
  Private Shared Sub OnDialog(ByVal sName As String, ByVal act As Action(Of Form))
    ' Set this up before the click that opens the dialog. ShowDialog blocks the test until the
    ' dialog closes, and this Tick runs inside the dialog's own message loop every 200 ms. The
    ' timer stops before act runs, so act runs only once, on the first visible form with that
    ' name.
    Dim tmr As New Timer With {.Interval = 200}
    AddHandler tmr.Tick, Sub()
                           For Each f As Form In Application.OpenForms
                             If f.Name = sName AndAlso f.Visible Then
                               tmr.Stop()
                               act(f)
                               Exit Sub
                             End If
                           Next
                         End Sub
    tmr.Start()
  End Sub

  Private Shared Function Ctl(Of T)(ByVal parent As Control, ByVal sName As String) As T
    ' Find with True searches all descendants, and the first match is taken. When no control has
    ' that name, indexing (0) throws.
    Return CType(CObj(parent.Controls.Find(sName, True)(0)), T)
  End Function

  ''' <summary>A PresenceList on the common device (server presence, groups), view USER.</summary>
  Private Function UserList() As PresenceList
    ' Host comes before Initialize, so the list is already on a shown form when it loads the USER
    ' view from the common device.
    Dim pl As New PresenceList
    Host(pl)
    pl.Initialize(Telephony(devCommon), "USER")
    Fixture.Pump(100)
    Return pl
  End Function

  Private Shared Function GridOf(ByVal pl As PresenceList) As DataGridView
    Return CType(Mem(pl, "Grid"), DataGridView)
  End Function

  ''' <summary>The grid row of a peer by its number (the Telephone column).</summary>
  Private Shared Function RowOf(ByVal pl As PresenceList, ByVal sTel As String) As DataGridViewRow
    ' Group header rows carry an "Open" value in their tagged packet. The "@@@" default marks that
    ' the value is absent, so only peer rows match. The function returns Nothing when no peer row
    ' has that number.
    For Each r As DataGridViewRow In GridOf(pl).Rows
      If CStr(r.Cells("colCurrentTel").Value) = sTel AndAlso CType(r.Tag, dbPacket).Value("Open", "@@@") = "@@@" Then Return r
    Next
    Return Nothing
  End Function

  Private Shared Sub SelectRow(ByVal pl As PresenceList, ByVal r As DataGridViewRow)
    ' Clearing the selection first leaves exactly this row selected. The short pump lets the
    ' control react to the new selection.
    GridOf(pl).ClearSelection()
    r.Selected = True
    Fixture.Pump(50)
  End Sub

  Private Shared Function CustomRecord() As dbPacket
    ' The custom list and the layout of the signed-in user are stored in EXTRADATA under EntityId
    ' = user id, EntityType US and Type CUSTOMPRESENCE. The filter is passed as one "Name=Value"
    ' list string.
    Return gSession.dbGet("EXTRADATA", New dbFilter("EntityId=" & gSession.User.Id & ",EntityType=US,Type=CUSTOMPRESENCE")).FirstEntity
  End Function

  '--- PresenceList

  <Fact>
  Public Sub PresenceListShowsUsersGroupedAndFollowsDroppedStates()
    Dim pl As PresenceList = UserList()
    ' When grouped by department, each header row has a group name in colName and an empty state,
    ' which is why "Sales|;" is expected. "(No department)|;" directly followed by the user who
    ' has no department shows that the header comes before its members.
    CType(Mem(pl, "mnuGroupDept"), ToolStripMenuItem).PerformClick()
    Dim sRows As String = ""
    For Each r As DataGridViewRow In GridOf(pl).Rows
      sRows &= r.Cells("colName").Value & "|" & r.Cells("colState").Value & ";"
    Next
    Assert.True(sRows.Contains("Sales|;"), sRows)
    Assert.True(sRows.Contains("Ben Carter|Onhook;"), sRows)
    Assert.True(sRows.Contains("(No department)|;Carla Diaz|Onhook;"), sRows)

    ' The grid follows a dropped state asynchronously, so the state is waited for rather than read
    ' at once.
    Drop("<Presence><User>ben</User><State>HELD</State></Presence>")
    Assert.True(WaitFor(Function() CStr(RowOf(pl, "202").Cells("colState").Value) = "Held"))
    ' A held line blinks: its picture changes with the ring timer's quarters.
    Dim img As Object = RowOf(pl, "202").Cells("colPicture").Value
    ' The picture is compared by reference. The held row must get a different image object within
    ' 2000 ms for the blink to count.
    Assert.True(WaitFor(Function() RowOf(pl, "202").Cells("colPicture").Value IsNot img, 2000))
    ' Grouping is put back to none, so later lists in the run do not start grouped.
    CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
  End Sub

  <Fact>
  Public Sub PresenceListSearchFiltersAndEnterDialsTheVisiblePeer()
    Dim pl As PresenceList = UserList()
    Dim tsSearch As ToolStripTextBox = CType(Mem(pl, "tsSearch"), ToolStripTextBox)
    ' OnEnter is raised first, so the search box goes through its enter handling as if a user had
    ' focused it. Only then is the text typed. A search for "carter" leaves 202 visible and hides
    ' 203.
    Invoke(tsSearch.TextBox, "OnEnter", EventArgs.Empty)
    tsSearch.Text = "carter"
    Assert.True(RowOf(pl, "202").Visible)
    Assert.False(RowOf(pl, "203").Visible)

    ' Enter (character 13) dials the one peer still visible. The server row of device 102 turning
    ' RINGING proves the call went out.
    Invoke(tsSearch.TextBox, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    Assert.True(WaitFor(Function() UCase(Row("DEVICE", "102").Value("State")) = "RINGING"))
  End Sub

  <Fact>
  Public Sub PresenceListDoubleClickCallsAndTheMenuDeflectsARingingCall()
    Dim pl As PresenceList = UserList()
    Dim grd As DataGridView = GridOf(pl)
    ' A double-click on the name cell of the 202 row places a call to that peer.
    Invoke(grd, "OnCellDoubleClick", New DataGridViewCellEventArgs(grd.Columns("colName").Index, RowOf(pl, "202").Index))
    Assert.True(WaitFor(Function() UCase(Row("DEVICE", "102").Value("State")) = "RINGING"))
    ' Reset clears the outgoing call, so the incoming call below finds an idle line.
    Reset()

    ' While the line rings, mnuMakeCall carries the Tag "Deflect". Clicking it passes the ringing
    ' call to the selected peer, so device 103 rings instead of a new call being made.
    Drop("<Call><From>01632960002</From><Name>Tom Baker</Name></Call>")
    Assert.Equal("RINGING", UCase(gDevice.State))
    SelectRow(pl, RowOf(pl, "203"))
    Dim mnu As ToolStripMenuItem = CType(Mem(pl, "mnuMakeCall"), ToolStripMenuItem)
    Assert.Equal("Deflect", CStr(mnu.Tag))
    mnu.PerformClick()
    Assert.True(WaitFor(Function() UCase(Row("DEVICE", "103").Value("State")) = "RINGING"))
  End Sub

  <Fact>
  Public Sub PresenceListRaisesHistoryAndMessageActions()
    Dim pl As New PresenceList
    ' ExtendedSupport is set before Initialize. Menu actions come back through DoAction as an
    ' action string, plus a values packet for history only; the handler keeps the last non-null
    ' packet.
    pl.ExtendedSupport = True
    Host(pl)
    pl.Initialize(Telephony(devCommon), "USER")
    Dim sActions As String = ""
    Dim xLast As dbPacket = Nothing
    AddHandler pl.DoAction, Sub(sAction As String, xValues As dbPacket)
                              sActions &= sAction & ";"
                              If xValues IsNot Nothing Then xLast = xValues
                            End Sub
    SelectRow(pl, RowOf(pl, "202"))
    CType(Mem(pl, "mnuHistory"), ToolStripMenuItem).PerformClick()
    ' The history action filters on the selected peer's user id, which is "2".
    Assert.Equal("2", CStr(xLast.Value("Filter\UserId")))
    CType(Mem(pl, "mnuSendMsg"), ToolStripMenuItem).PerformClick()
    ' Both actions arrive in click order, each closed with ";". The message action addresses the
    ' peer by short name.
    Assert.Equal("OtherHistory(,Name=Ben Carter);Message(,Destination=ben);", sActions)
  End Sub

  <Fact>
  Public Sub PresenceListAddsAPickedPeerToTheCustomListAndRemovesIt()
    Dim pl As New PresenceList
    Host(pl)
    ' Initialize with no arguments opens the custom list. All rows are removed first, so the list
    ' starts empty whatever earlier runs saved.
    pl.Initialize()
    For Each r As DataGridViewRow In GridOf(pl).Rows
      r.Selected = True
    Next
    CType(Mem(pl, "tsRemove"), ToolStripButton).PerformClick()
    Assert.Equal(0, GridOf(pl).RowCount)

    ' The dialog handler is armed before tsAdd is clicked, because that click opens frmSelectPeers
    ' modally. Only the row tagged "User:2" is picked.
    OnDialog("frmSelectPeers", Sub(f As Form)
                                 Ctl(Of TextBox)(f, "txtName").Text = "Carter"
                                 Ctl(Of Button)(f, "Search").PerformClick()
                                 Dim g As DataGridView = Ctl(Of DataGridView)(f, "Grid")
                                 g.ClearSelection()
                                 For Each r As DataGridViewRow In g.Rows
                                   If CStr(r.Tag) = "User:2" Then r.Selected = True
                                 Next
                                 Ctl(Of Button)(f, "OK").PerformClick()
                               End Sub)
    CType(Mem(pl, "tsAdd"), ToolStripButton).PerformClick()
    Assert.Equal(1, GridOf(pl).RowCount)
    Assert.Equal("Ben Carter", CStr(GridOf(pl).Rows(0).Cells("colName").Value))
    ' The saved Ids field is a comma-terminated list, so one user gives "User:2,".
    Assert.Equal("User:2,", CStr(CustomRecord().Value("Ids")))

    ' A new list on the same user shows the saved list.
    Dim pl2 As New PresenceList
    ' A second list for the same user reads the saved record, so it shows extension 202 without
    ' any adding.
    Host(pl2)
    pl2.Initialize()
    Assert.NotNull(RowOf(pl2, "202"))

    SelectRow(pl, GridOf(pl).Rows(0))
    CType(Mem(pl, "tsRemove"), ToolStripButton).PerformClick()
    Assert.Equal(0, GridOf(pl).RowCount)
    ' Removing the last peer saves an empty Ids value, not a missing record.
    Assert.Equal("", CStr(CustomRecord().Value("Ids")))
  End Sub

  <Fact>
  Public Sub PresenceListViewMenuSwitchesBetweenExtensionsAndTheCustomList()
    Dim pl As PresenceList = UserList()
    ' The extensions view lists devices, so extension 203 appears as its own row.
    pl.mnuViewExts.PerformClick()
    Assert.Equal("EXTENSION", pl.View)
    Assert.NotNull(RowOf(pl, "203"))
    ' The peer is saved before the view is switched, so the custom view loads exactly this one
    ' entry.
    pl.AddPeer("201")
    pl.SaveCustom()
    pl.mnuViewCustom.PerformClick()
    Assert.Equal("CUSTOM", pl.View)
    Assert.Equal(1, GridOf(pl).RowCount)
    Assert.Equal("Anna Berg", CStr(GridOf(pl).Rows(0).Cells("colName").Value))
    ' The view is set back to USER, because the view chosen last is remembered for the next
    ' window.
    pl.mnuViewUsers.PerformClick()
  End Sub

  <Fact>
  Public Sub PresenceListLayoutIsSavedAndLoaded()
    Dim pl As PresenceList = UserList()
    ' The private tsColumn_Click is called by name with a new menu item whose Tag names the
    ' column. The sort key is saved upper-cased, as "COLNAME".
    CType(Mem(pl, "mnuSortName"), ToolStripMenuItem).PerformClick()
    Invoke(pl, "tsColumn_Click", New ToolStripMenuItem With {.Tag = "colDepartment", .Checked = True}, EventArgs.Empty)
    Assert.Equal("COLNAME", CStr(CustomRecord().Value("Sort")))

    ' A second list must load both the saved sort and the hidden department column. The column and
    ' the telephone sort are then restored, so later lists do not inherit them.
    Dim pl2 As PresenceList = UserList()
    Assert.True(CType(Mem(pl2, "mnuSortName"), ToolStripMenuItem).Checked)
    Assert.False(GridOf(pl2).Columns("colDepartment").Visible)
    GridOf(pl2).Columns("colDepartment").Visible = True
    CType(Mem(pl2, "mnuSortTel"), ToolStripMenuItem).PerformClick()
  End Sub

  <Fact>
  Public Sub PresenceListBottomPanelShowsTheSelectedPeer()
    ' The DND state and absence text are dropped before the list is built, so the list loads them
    ' with its first rows.
    Drop("<Presence><User>ben</User><DndState>ON</DndState><AbsenceText>Training</AbsenceText></Presence>")
    Dim pl As PresenceList = UserList()
    ' The bottom panel is clicked only when it is unchecked, because a click on a checked item
    ' would hide the panel.
    If pl.BottomToolStripMenuItem.CheckState <> CheckState.Checked Then pl.BottomToolStripMenuItem.PerformClick()
    SelectRow(pl, RowOf(pl, "202"))
    Assert.True(CType(Mem(pl, "pnlPeer"), Panel).Visible)
    Assert.Equal("Ben Carter", CType(Mem(pl, "lblName"), Label).Text)
    ' DND is shown in the forward label, and the absence text in the message label.
    Assert.Equal("DND", CType(Mem(pl, "lblForward"), Label).Text)
    Assert.Equal("Training", CType(Mem(pl, "lblMessage"), Label).Text)

    ' The two clicks hide the panel and then show it again, leaving the setting as it was found.
    pl.BottomToolStripMenuItem.PerformClick()
    Assert.False(CType(Mem(pl, "pnlPeer"), Panel).Visible)
    pl.BottomToolStripMenuItem.PerformClick()
  End Sub

  <Fact>
  Public Sub PresenceListReloadsWhenItsDeviceBecomesReady()
    ' The list is bound to a new device that is not configured yet, and the grid is emptied.
    ' Configuring the device with extension 203 must make the list reload by itself.
    Dim oDevice As New UCClient.Device
    Dim pl As New PresenceList
    Host(pl)
    pl.Initialize(oDevice, "USER")
    pl.ClearGrid()
    Assert.Equal(0, GridOf(pl).RowCount)
    Dim xConfig As New dbPacket("Config")
    xConfig.Value("Extension") = "203"
    Assert.True(oDevice.Initialize(xConfig).Success)
    Assert.True(WaitFor(Function() RowOf(pl, "202") IsNot Nothing))
  End Sub

  <Fact>
  Public Sub PresenceWindowOpensInTheViewChosenLast()
    ' The presence window is opened, switched to extensions and closed. The next window must open
    ' in EXTENSION, and the last line restores USER for later tests.
    Common.RunAction("Open(Presence)", Nothing)
    WindowOf(Of PresenceList)(m_Forms).mnuViewExts.PerformClick()
    WindowOf(Of PresenceList)(m_Forms).FindForm().Close()
    Common.RunAction("Open(Presence)", Nothing)
    Dim pl As PresenceList = WindowOf(Of PresenceList)(m_Forms)
    Assert.Equal("EXTENSION", pl.View)
    pl.mnuViewUsers.PerformClick()
  End Sub

  <Fact>
  Public Sub UpdateThatMovesARowToAnotherGroupRegroupsTheList()
    Dim pl As PresenceList = UserList()
    CType(Mem(pl, "mnuGroupUserState"), ToolStripMenuItem).PerformClick()
    ' Console.Error is redirected while the update runs and restored in Finally, even when the
    ' wait fails. Grouping by user state makes BUSY move row 202 into another group, and that move
    ' must log nothing mentioning Devices_Updated.
    Dim wOld As IO.TextWriter = Console.Error
    Dim wErrors As New IO.StringWriter
    Console.SetError(wErrors)
    Try
      Drop("<Presence><Extension>202</Extension><UserState>BUSY</UserState></Presence>")
      Assert.True(WaitFor(Function() CStr(RowOf(pl, "202").Cells("colUserState").Value) = "Busy"))
    Finally
      Console.SetError(wOld)
    End Try
    Assert.DoesNotContain("Devices_Updated", wErrors.ToString())
    CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
  End Sub

  '--- PresenceView

  <Fact>
  Public Sub PresenceViewShowsUsersWithStatesAndOperatorTiles()
    Dim pv As New PresenceView
    Host(pv)
    ' The call passes the device, entity type USER, an empty filter and the style "STATE". The
    ' Details view is needed so that sub-items line up with the columns.
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "USER", New dbFilter, "STATE")
    pv.ChangeView(View.Details)
    Dim itm As ListViewItem = Nothing
    For Each i As ListViewItem In pv.Items
      If CStr(CType(i.Tag, dbPacket).Value("ShortName")) = "ben" Then itm = i
    Next
    Assert.Equal("ben", itm.Text)
    ' Sub-items are indexed by the position of the named column header, not by a fixed number, so
    ' column order does not matter.
    Assert.Equal("Ben Carter", itm.SubItems(pv.Columns.IndexOf(CType(Mem(pv, "colName"), ColumnHeader))).Text)
    Assert.Equal("ONHOOK", itm.SubItems(pv.Columns.IndexOf(CType(Mem(pv, "colState"), ColumnHeader))).Text)

    ' The OPERATOR style switches to owner-drawn tiles. The private draw handler is called on a
    ' bitmap with item 0 selected, and the test passes only if drawing does not throw.
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "USER", New dbFilter, "OPERATOR")
    Assert.Equal(View.Tile, pv.View)
    Assert.True(pv.OwnerDraw)
    Using bmp As New Drawing.Bitmap(300, 60), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
      pv.Items(0).Selected = True
      Invoke(pv, "PresenceView_DrawItem", pv, New DrawListViewItemEventArgs(g, pv.Items(0), New Drawing.Rectangle(0, 0, 300, 60), 0, ListViewItemStates.Selected))
    End Using
  End Sub

  <Fact>
  Public Sub PresenceViewMenuCallsTheNumberAndSetsAvailability()
    Dim pv As New PresenceView
    ' ShowActions is set before Initialize, so the context menu offers the call and profile items.
    pv.ShowActions = True
    Host(pv)
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "USER", New dbFilter, "STATE")
    For Each i As ListViewItem In pv.Items
      ' The item text starts with the short name and a space, so "ben " selects that one user and
      ' not a longer name that merely starts the same way.
      i.Selected = i.Text.StartsWith("ben ")
    Next
    ' A right mouse-up prepares the context menu. It is closed at once so that no popup stays
    ' open, and the items read just before keep the state the menu gave them.
    Invoke(pv, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
    Dim mnuMakeCall As ToolStripMenuItem = CType(Mem(pv, "mnuMakeCall"), ToolStripMenuItem)
    Dim tsProfile As ToolStripMenuItem = CType(Mem(pv, "tsProfile"), ToolStripMenuItem)
    CType(Mem(pv, "mnuContext"), ContextMenuStrip).Close()
    Assert.True(tsProfile.Available)
    ' The counts before and after prove that the click logged exactly one MakeCall to 202.
    Dim nBefore As Integer = LogCount(devCommon, "MakeCall 202")
    mnuMakeCall.PerformClick()
    Assert.Equal(nBefore + 1, LogCount(devCommon, "MakeCall 202"))
    Assert.True(WaitFor(Function() UCase(Row("DEVICE", "102").Value("State")) = "RINGING"))
    Reset()

    ' A user's availability set here reaches his extension; the signed-in user's the tray and the line too.
    Dim sShown As String = ""
    ' The helper selects the user's item, prepares the menu and arms the frmProfile handler, then
    ' clicks tsProfile. In the dialog it picks state index 2, records the text shown and sets the
    ' message before OK.
    Dim SetAway As Action(Of String, String) = Sub(sUser As String, sText As String)
                                                 For Each i As ListViewItem In pv.Items
                                                   i.Selected = i.Text.StartsWith(sUser & " ")
                                                 Next
                                                 Invoke(pv, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                                                 CType(Mem(pv, "mnuContext"), ContextMenuStrip).Close()
                                                 OnDialog("frmProfile", Sub(f As Form)
                                                                          Ctl(Of ctlInput)(f, "inpState").cmbValue.SelectedIndex = 2
                                                                          sShown = Ctl(Of ctlInput)(f, "inpState").cmbValue.Text
                                                                          Ctl(Of ctlInput)(f, "inpMessage").txtValue.Text = sText
                                                                          Ctl(Of Button)(f, "btnOK").PerformClick()
                                                                        End Sub)
                                                 tsProfile.PerformClick()
                                               End Sub
    ' Finally puts the signed-in user back to AVAILABLE and waits for the tray to agree, so later
    ' tests start available.
    Try
      SetAway("ben", "Lunch till 1")
      Assert.True(WaitFor(Function() Row("DEVICE", "102").Value("AbsenceText") = "Lunch till 1"), "ben's extension misses his availability")
      ' Setting a user away writes both AbsenceText and UserState AWAY onto that user's extension
      ' row.
      Assert.Equal("AWAY", Row("DEVICE", "102").Value("UserState"))
      SetAway("anna", "Out until Monday")
      Assert.Equal("Away", sShown)
      ' For the signed-in user, the change must also reach the user row, the tray's Away item and
      ' the local device's Data.
      Assert.True(WaitFor(Function() Row("USER", "1").Value("UserState") = "AWAY"))
      Assert.True(WaitFor(Function() CType(Mem(gTrayMenu, "tsmAway"), ToolStripMenuItem).Checked), "the tray's Away is not checked")
      Assert.Equal("Out until Monday", CStr(CType(gDevice.GetProperty("Data"), dbPacket).Value("AbsenceText")))
    Finally
      SetUserState("AVAILABLE")
      WaitFor(Function() CType(Mem(gTrayMenu, "tsmAvail"), ToolStripMenuItem).Checked)
      Reset()
    End Try
  End Sub

  <Fact>
  Public Sub OperatorTileTimeRestartsWhenThePeerAnswers()
    ' LastChange is read right after the ringing drop. The 1100 ms pump makes any later timestamp
    ' differ even at one-second resolution, and answering with OFFHOOK must write a new, non-empty
    ' value.
    Common.RunAction("Open(Operator)", Nothing)
    Dim pv As PresenceView = WindowOf(Of PresenceView)(m_Forms)
    Dim xBen As dbPacket = Nothing
    For Each i As ListViewItem In pv.Items
      If CStr(CType(i.Tag, dbPacket).Value("ShortName")) = "ben" Then xBen = CType(i.Tag, dbPacket)
    Next
    Drop("<Presence><User>ben</User><State>RINGING</State></Presence>")
    Dim sRang As String = CStr(xBen.Value("LastChange"))
    Fixture.Pump(1100)
    Drop("<Presence><User>ben</User><State>OFFHOOK</State></Presence>")
    Assert.True(WaitFor(Function() Len(CStr(xBen.Value("LastChange"))) > 0 AndAlso CStr(xBen.Value("LastChange")) <> sRang))
  End Sub

  '--- Presence

  <Fact>
  Public Sub PresenceShowsAUserAndFollowsItsChanges()
    Dim p As New Presence
    Host(p, 300, 44)
    ' Initialize returns True when the filter Id=2 finds the user.
    Assert.True(p.Initialize("USER", New dbFilter("Id", "2")))
    Assert.Equal("ben", CType(Mem(p, "txtShortName"), Label).Text)
    Assert.Equal("Ben Carter", CType(Mem(p, "txtName"), Label).Text)
    ' This presence is addressed by extension, not by user, and must still update the same
    ' control.
    Drop("<Presence><Extension>202</Extension><State>OFFHOOK</State><AbsenceText>Training</AbsenceText></Presence>")
    Assert.True(WaitFor(Function() p.State = "OFFHOOK"))
    Assert.Equal("Training", CType(Mem(p, "txtMessage"), Label).Text)
  End Sub

  <Fact>
  Public Sub PresenceMenuRaisesTheServerActions()
    Dim p As New Presence
    Host(p, 300, 44)
    p.Initialize("USER", New dbFilter("Id", "2"))
    Dim sAction As String = ""
    AddHandler p.DoAction, Sub(s As String, x As dbPacket) sAction = s
    Dim lbl As Label = CType(Mem(p, "txtName"), Label)
    ' A right click on the name label builds m_Menu. The last item must be "Send message", and
    ' raising OnItemClicked on the menu produces the message action.
    Invoke(lbl, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
    Dim mnu As ContextMenuStrip = CType(Mem(p, "m_Menu"), ContextMenuStrip)
    Dim oItem As ToolStripItem = mnu.Items(mnu.Items.Count - 1)
    Assert.Equal("Send message", oItem.Text)
    Invoke(mnu, "OnItemClicked", New ToolStripItemClickedEventArgs(oItem))
    Assert.Equal("Message(,Destination=ben)", sAction)
    mnu.Close()
  End Sub

  '--- frmSelectPeers

  <Fact>
  Public Sub SelectPeersReturnsTheChosenPeers()
    ' The search for "a" returns users and devices. Tags carry the type, so "User:2" and
    ' "Device:103" are chosen. The device entry shows 203 as both its number and its short name.
    OnDialog("frmSelectPeers", Sub(f As Form)
                                 Ctl(Of TextBox)(f, "txtName").Text = "a"
                                 Ctl(Of Button)(f, "Search").PerformClick()
                                 Dim g As DataGridView = Ctl(Of DataGridView)(f, "Grid")
                                 g.ClearSelection()
                                 For Each r As DataGridViewRow In g.Rows
                                   r.Selected = (CStr(r.Tag) = "User:2" Or CStr(r.Tag) = "Device:103")
                                 Next
                                 Ctl(Of Button)(f, "OK").PerformClick()
                               End Sub)
    Dim xResult As dbResult = SelectPeers("", Nothing, True)
    Assert.True(xResult.Success)
    Dim sPeers As String = ""
    For Each x As dbPacket In xResult.Entities
      sPeers &= x.Value("Id") & "=" & x.Value("CurrentTel") & "/" & x.Value("ShortName") & ";"
    Next
    Assert.True(sPeers.Contains("User:2=202/ben;"), sPeers)
    Assert.True(sPeers.Contains("Device:103=203/203;"), sPeers)

    ' When the dialog is cancelled, SelectPeers reports Success False.
    OnDialog("frmSelectPeers", Sub(f As Form) Ctl(Of Button)(f, "Cancel").PerformClick())
    Assert.False(SelectPeers("", Nothing, True).Success)
  End Sub

  <Fact>
  Public Sub SelectPeersSearchesWithinTheCallersFilterAndPeerType()
    ' Every row found is selected, yet the caller's USER type and its CurrentTel=202 filter limit
    ' the result to user 2.
    OnDialog("frmSelectPeers", Sub(f As Form)
                                 Ctl(Of TextBox)(f, "txtName").Text = "a"
                                 Ctl(Of Button)(f, "Search").PerformClick()
                                 For Each r As DataGridViewRow In Ctl(Of DataGridView)(f, "Grid").Rows
                                   r.Selected = True
                                 Next
                                 Ctl(Of Button)(f, "OK").PerformClick()
                               End Sub)
    Dim sPeers As String = ""
    For Each x As dbPacket In SelectPeers("USER", New dbFilter("CurrentTel", "202"), True).Entities
      sPeers &= x.Value("Id") & ";"
    Next
    Assert.Equal("User:2;", sPeers)
  End Sub

  '--- SessionStatus and frmAgent

  Private Function Status() As SessionStatus
    ' The status control is built on the signed-in user's device, extension 201.
    Dim s As New SessionStatus
    Host(s, 320, 120)
    s.Initialize(Telephony(gDevice))
    Fixture.Pump(100)
    Return s
  End Function

  <Fact>
  Public Sub SessionStatusShowsTheLineAndSavesTheAbsenceText()
    Dim s As SessionStatus = Status()
    Assert.Equal("201 Anna Berg", CType(Mem(s, "lblName"), Label).Text)
    ' The private click handler is called by name to open the edit box. Enter (character 13) saves
    ' the text to the label and to the server row of device 101.
    Invoke(s, "lblMessage_Click", s, EventArgs.Empty)
    Dim txt As TextBox = CType(Mem(s, "txtMessage"), TextBox)
    Assert.True(txt.Visible)
    txt.Text = "Back at 3"
    Invoke(txt, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    Assert.True(WaitFor(Function() CType(Mem(s, "lblMessage"), Label).Text = "Back at 3"))
    Assert.Equal("Back at 3", CStr(Row("DEVICE", "101").Value("AbsenceText")))
    ' The absence text is cleared so later tests see none.
    gDevice.SetProperty("AbsenceText", "")
  End Sub

  <Fact>
  Public Sub SessionStatusMenuSetsDndForwardAndAvailability()
    Dim s As SessionStatus = Status()
    ' The forward picture's Tag reports the forward mode: "DND" after tsDND, and empty after
    ' cancel.
    CType(Mem(s, "tsDND"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() CStr(CType(Mem(s, "picForward"), Label).Tag) = "DND"))
    CType(Mem(s, "tsForwardCancel"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() CStr(CType(Mem(s, "picForward"), Label).Tag) = ""))

    Dim tsDest As ToolStripTextBox = CType(Mem(s, "tsForwardDest"), ToolStripTextBox)
    ' Enter in the forward box sets a forward. The server keeps the destination "205" as
    ' ForwardState, and cancel turns it back to "OFF".
    tsDest.Text = "205"
    Invoke(tsDest.TextBox, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    Assert.True(WaitFor(Function() CStr(CType(Mem(s, "picForward"), Label).Tag) = "FORWARD"))
    Assert.Equal("205", CStr(Row("DEVICE", "101").Value("ForwardState")))
    CType(Mem(s, "tsForwardCancel"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() CStr(Row("DEVICE", "101").Value("ForwardState")) = "OFF"))

    ' The Away and Available items change the user row's UserState in that order.
    CType(Mem(s, "tsProfileAway"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() CStr(Row("USER", "1").Value("UserState")) = "AWAY"))
    CType(Mem(s, "tsProfileAvailable"), ToolStripMenuItem).PerformClick()
    Assert.True(WaitFor(Function() CStr(Row("USER", "1").Value("UserState")) = "AVAILABLE"))
  End Sub

  <Fact>
  Public Sub AgentLoginAsksTheFieldsTheDeviceNeedsAndLogsIn()
    Dim s As SessionStatus = Status()
    Dim sPanels As String = ""
    ' The panels are read inside the dialog, because they only exist while it is open. Login shows
    ' all three panels, while logout hides the password panel and is confirmed with OK.
    OnDialog("frmAgent", Sub(f As Form)
                           For Each sPanel As String In New String() {"pnlAgent", "pnlGroup", "pnlPassword"}
                             sPanels &= sPanel & "=" & Ctl(Of Panel)(f, sPanel).Visible & ";"
                           Next
                           Ctl(Of TextBox)(f, "txtUser").Text = "7001"
                           Ctl(Of TextBox)(f, "txtGroup").Text = "500"
                           Ctl(Of TextBox)(f, "txtPassword").Text = "1234"
                           Ctl(Of Button)(f, "OK").PerformClick()
                         End Sub)
    ' The count is taken before the click, because the click blocks until the dialog closes.
    ' Exactly one new "Agent" log line must follow.
    Dim nBefore As Integer = LogCount(gDevice, "Agent")
    CType(Mem(s, "tsAgentLogin"), ToolStripMenuItem).PerformClick()
    Assert.Equal("pnlAgent=True;pnlGroup=True;pnlPassword=True;", sPanels)
    Assert.Equal(nBefore + 1, LogCount(gDevice, "Agent"))

    sPanels = ""
    OnDialog("frmAgent", Sub(f As Form)
                           For Each sPanel As String In New String() {"pnlAgent", "pnlGroup", "pnlPassword"}
                             sPanels &= sPanel & "=" & Ctl(Of Panel)(f, sPanel).Visible & ";"
                           Next
                           Ctl(Of Button)(f, "OK").PerformClick()
                         End Sub)
    CType(Mem(s, "tsAgentLogout"), ToolStripMenuItem).PerformClick()
    Assert.Equal("pnlAgent=True;pnlGroup=True;pnlPassword=False;", sPanels)
  End Sub

  <Fact>
  Public Sub StatusWindowShowsTheUserAndATilePerLiveCall()
    ' The status window is found by its caption "Status". Its tile panel holds one control at rest
    ' and two while a call is live, with the call tile at index 0. After the hangup the count
    ' returns to 1.
    Common.RunAction("Open(Status)", Nothing)
    Dim f As Form = Nothing
    For Each fOpen As Form In Application.OpenForms
      If fOpen.Text = "Status" Then f = fOpen
    Next
    Try
      Dim pnl As Control = Find(f, "pnlTiles")
      Dim p As Presence = CType(Find(f, "Presence"), Presence)
      Assert.Equal("anna", CType(Mem(p, "txtShortName"), Label).Text)
      SetUserState("AWAY")
      Assert.True(WaitFor(Function() CType(Mem(p, "txtUserState"), Label).Text = "Away"))
      Drop("<Call><From>01632960077</From><Name>Jones</Name></Call>")
      Assert.True(WaitFor(Function() pnl.Controls.Count = 2))
      Dim c As CallItem = CType(pnl.Controls(0), CallItem)
      Assert.Equal("01632960077 Jones", CType(Mem(c, "txtCaller"), Label).Text)
      Assert.Equal("Ringing", CType(Mem(c, "txtState"), Label).Text)
      Drop("<Hangup/>")
      Assert.True(WaitFor(Function() pnl.Controls.Count = 1))
    Finally
      ' The user state is restored and the window closed even when an assertion fails.
      SetUserState("AVAILABLE")
      f.Close()
    End Try
  End Sub

  '--- the rules they rest on

  <Fact>
  Public Sub CustomIdsMatchWholeIdsOnly()
    Dim pl As New PresenceList
    Host(pl)
    pl.Initialize()
    For Each r As DataGridViewRow In GridOf(pl).Rows
      r.Selected = True
    Next
    CType(Mem(pl, "tsRemove"), ToolStripButton).PerformClick()
    Assert.Equal(0, GridOf(pl).RowCount)
    ' "202" (ben's extension) and "2" (ben as a user): "2," is inside "202,".
    pl.AddPeers("202,2")
    ' The extension "202" and the user id "2" become two rows. "2," lies inside "202,", so only a
    ' whole-id match keeps them apart.
    Assert.Equal(2, GridOf(pl).RowCount)
    For Each r As DataGridViewRow In GridOf(pl).Rows
      r.Selected = True
    Next
    CType(Mem(pl, "tsRemove"), ToolStripButton).PerformClick()
  End Sub

  <Fact>
  Public Sub EmptyGroupIsNamedOnlyForDepartments()
    Dim pl As PresenceList = UserList()
    ' Grouping by direction gives an empty group the header "[]". The "(No department)" name
    ' appears only when grouping by department.
    CType(Mem(pl, "mnuGroupDirection"), ToolStripMenuItem).PerformClick()
    Dim sHeaders As String = ""
    For Each r As DataGridViewRow In GridOf(pl).Rows
      If CType(r.Tag, dbPacket).Value("Open", "@@@") <> "@@@" Then sHeaders &= "[" & CStr(r.Cells("colName").Value) & "]"
    Next
    Assert.True(sHeaders.Contains("[]"), sHeaders)
    Assert.False(sHeaders.Contains("(No department)"), sHeaders)
    CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
  End Sub

  <Fact>
  Public Sub DoubleClickOnAGroupHeaderCallsNobody()
    Dim pl As PresenceList = UserList()
    CType(Mem(pl, "mnuGroupDept"), ToolStripMenuItem).PerformClick()
    Dim grd As DataGridView = GridOf(pl)
    Dim nBefore As Integer = LogCount(devCommon, "MakeCall")
    ' Row 0 is a department header when grouped. A double-click on it must add no MakeCall line to
    ' the log.
    Invoke(grd, "OnCellDoubleClick", New DataGridViewCellEventArgs(grd.Columns("colName").Index, 0))
    Assert.Equal(nBefore, LogCount(devCommon, "MakeCall"))
    CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
  End Sub

  <Fact>
  Public Sub LayoutOfAFilteredListIsSavedToo()
    Dim pl As New PresenceList
    Host(pl)
    ' A list built from entity type and filter saves its sort as well. The second list checks the
    ' saved sort, then sets telephone sort back.
    pl.Initialize("USER", New dbFilter)
    CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
    CType(Mem(pl, "mnuSortDept"), ToolStripMenuItem).PerformClick()
    Dim pl2 As New PresenceList
    Host(pl2)
    pl2.Initialize("USER", New dbFilter)
    Assert.True(CType(Mem(pl2, "mnuSortDept"), ToolStripMenuItem).Checked)
    CType(Mem(pl2, "mnuSortTel"), ToolStripMenuItem).PerformClick()
  End Sub

  <Fact>
  Public Sub FirstPartyViewKeepsTheSavedCustomList()
    ' The view built on the local device keeps its custom list in Presence.xml under the
    ' application-data folder. After switching to the users view, the file must still hold "203,".
    Dim sFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), gAppName, "Presence.xml")
    Dim pl As New PresenceList
    Host(pl)
    pl.Initialize(Telephony(gDevice), "CUSTOM")
    For Each r As DataGridViewRow In GridOf(pl).Rows
      r.Selected = True
    Next
    CType(Mem(pl, "tsRemove"), ToolStripButton).PerformClick()
    pl.AddPeer("203")
    pl.SaveCustom()
    pl.mnuViewUsers.PerformClick()
    ' The users view shows at least the three fixture users.
    Assert.True(GridOf(pl).RowCount >= 3)
    Assert.Equal("203,", CStr(UCDatabase.StringToPacket(IO.File.ReadAllText(sFile)).Value("Ids")))
  End Sub

  <Fact>
  Public Sub FirstPartyListShowsAUserAddedLaterAndFollowsIt()
    Dim pl As New PresenceList
    Host(pl)
    pl.Initialize(Telephony(gDevice), "USER")
    Assert.NotNull(RowOf(pl, "202"))
    ' The CanCreate option lets dbSet create user h15user. The list built on the local device must
    ' add that new row and then follow its later UserState change.
    gSession.dbSet("USER", New dbFilter("ShortName", "h15user"), New dbPacket("Values", "Name=Hana Ito,CurrentTel=215,State=ONHOOK,UserState=AVAILABLE"), New dbOptions("CanCreate"))
    Assert.True(WaitFor(Function() RowOf(pl, "215") IsNot Nothing))
    Assert.Equal("Hana Ito", CStr(RowOf(pl, "215").Cells("colName").Value))
    gSession.dbSet("USER", New dbFilter("ShortName", "h15user"), New dbPacket("Values", "UserState=AWAY"))
    Assert.True(WaitFor(Function() CStr(RowOf(pl, "215").Cells("colUserState").Value) = "Away"))
  End Sub

  <Fact>
  Public Sub RingTickChangesTheListOnTheUIThreadOnly()
    ' The picture cell is emptied and the private RingTimer_Tick runs on a worker thread, awaited
    ' with Wait. The cell must still be empty straight after, and must be set within 1000 ms,
    ' which means the change is applied on the UI thread.
    Dim pl As PresenceList = UserList()
    Drop("<Presence><User>ben</User><State>RINGING</State></Presence>")
    Assert.True(WaitFor(Function() CStr(RowOf(pl, "202").Cells("colState").Value) = "Ringing"))
    Dim cell As DataGridViewCell = RowOf(pl, "202").Cells("colPicture")
    Fixture.Pump(100)
    cell.Value = Nothing
    Threading.Tasks.Task.Run(Sub() Invoke(pl, "RingTimer_Tick", 0)).Wait()
    Assert.Null(cell.Value)
    Assert.True(WaitFor(Function() cell.Value IsNot Nothing, 1000))
  End Sub

  <Fact>
  Public Sub CustomViewKeepsItsPeersWhenReloaded()
    ' The peers added to a CUSTOM view must survive Reinitialize, which is why the count is
    ' checked again after the 300 ms pump.
    Dim pv As New PresenceView
    Host(pv)
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "CUSTOM", Nothing, "STATE")
    pv.AddPeers("User:2,User:3")
    Assert.Equal(2, pv.Items.Count)
    pv.Reinitialize()
    Fixture.Pump(300)
    Assert.Equal(2, pv.Items.Count)
  End Sub

  <Fact>
  Public Sub TileDrawingLeavesTheStockBrushesUsable()
    ' Tiles are drawn selected and unselected. Filling with the stock DarkGray and LightGray
    ' brushes afterwards fails if the drawing disposed them.
    Dim pv As New PresenceView
    Host(pv)
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "USER", New dbFilter, "OPERATOR")
    Using bmp As New Drawing.Bitmap(300, 60), g As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
      Invoke(pv, "PresenceView_DrawItem", pv, New DrawListViewItemEventArgs(g, pv.Items(0), New Drawing.Rectangle(0, 0, 300, 60), 0, ListViewItemStates.Selected))
      Invoke(pv, "PresenceView_DrawItem", pv, New DrawListViewItemEventArgs(g, pv.Items(0), New Drawing.Rectangle(0, 0, 300, 60), 0, 0))
      g.FillRectangle(Drawing.Brushes.DarkGray, 0, 0, 5, 5)
      g.FillRectangle(Drawing.Brushes.LightGray, 0, 0, 5, 5)
    End Using
  End Sub

  <Fact>
  Public Sub PresenceMergesAPacketUnderTheKeysItShows()
    ' EntityType DEVICE is set before Redraw. The second packet has the same Id and merges:
    ' DirectionState changes to O, ContactState stays Acme, and no Direction key is added.
    Dim p As New Presence
    Host(p, 300, 44)
    p.EntityType = "DEVICE"
    p.Redraw(New dbPacket("Row", "Id=9,ShortName=290,Name=Lobby,State=ONHOOK,DirectionState=I,ContactState=Acme"))
    p.Redraw(New dbPacket("Row", "Id=9,DirectionState=O"))
    Assert.Equal("O", CStr(p.Entity.Value("DirectionState")))
    Assert.Equal("Acme", CStr(p.Entity.Value("ContactState")))
    Assert.False(p.Entity.HasValue("Direction"))
  End Sub

  <Fact>
  Public Sub GroupWhoseNameStartsWithAnotherGroupsNameGetsItsOwnHeader()
    ' "Sales East" starts with "Sales" but must get its own header. Finally clears the department
    ' and ungrouping follows, even when the wait fails.
    Dim pl As PresenceList = UserList()
    CType(Mem(pl, "mnuGroupDept"), ToolStripMenuItem).PerformClick()
    Try
      gSession.dbSet("USER", New dbFilter("Id", "3"), New dbPacket("Values", "Department=Sales East"))
      Assert.True(WaitFor(Function() CStr(RowOf(pl, "203").Cells("colDepartment").Value) = "Sales East"))
      Dim sHeaders As String = ""
      For Each r As DataGridViewRow In GridOf(pl).Rows
        If CType(r.Tag, dbPacket).Value("Open", "@@@") <> "@@@" Then sHeaders &= "[" & CStr(r.Cells("colName").Value) & "]"
      Next
      Assert.True(sHeaders.Contains("[Sales]") AndAlso sHeaders.Contains("[Sales East]"), sHeaders)
    Finally
      gSession.dbSet("USER", New dbFilter("Id", "3"), New dbPacket("Values", "Department="))
      CType(Mem(pl, "mnuGroupNone"), ToolStripMenuItem).PerformClick()
    End Try
  End Sub

  <Fact>
  Public Sub ManualTilesTakeTheTileWidthSet()
    ' Tiles go to Manual size mode, and then the indexed value is set. The tile width must equal
    ' half the client width by integer division, for example a 501-wide client gives 250.
    Dim pv As New PresenceView
    Host(pv)
    pv.Initialize(CType(devCommon, Interfaces.IDevice), "USER", New dbFilter, "OPERATOR")
    pv.SizeMode = PresenceView.TileSizeMode.Manual
    pv(0) = 250
    Assert.Equal(pv.ClientSize.Width \ 2, pv.TileSize.Width)
  End Sub

  <Fact>
  Public Sub ADroppedUserStateOfThisUserReachesTheTraysAvailability()
    ' A dropped BUSY for the signed-in user must check the tray's tsmBusy item. Finally puts the
    ' user back to AVAILABLE and waits for tsmAvail.
    Try
      Drop("<Presence><User>anna</User><UserState>BUSY</UserState></Presence>")
      Assert.True(WaitFor(Function() CType(Mem(gTrayMenu, "tsmBusy"), ToolStripMenuItem).Checked), "the tray's Meeting is not checked")
    Finally
      SetUserState("AVAILABLE")
      WaitFor(Function() CType(Mem(gTrayMenu, "tsmAvail"), ToolStripMenuItem).Checked)
    End Try
  End Sub

End Class
