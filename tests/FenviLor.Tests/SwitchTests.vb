''' <summary>The server and the phone switch seen through the program's windows: calls from the tray
''' and from outside (the drop folder).</summary>
Public Class SwitchTests

  ''' <summary>
  ''' gDevice is reached through the IDeviceTelephony interface here, and CType throws
  ''' InvalidCastException if the signed-in device does not implement it, so every call through this
  ''' helper needs a telephony device.
  ''' </summary>
  Private Shared Function Telephony() As UCClient.Interfaces.IDeviceTelephony
    Return CType(gDevice, UCClient.Interfaces.IDeviceTelephony)
  End Function

  ''' <summary>
  ''' Docking the control into a shown form gives it a handle and a real layout, as it would have
  ''' inside the program; the caller must close the returned form.
  ''' </summary>
  Private Shared Function Host(ByVal ctl As Control) As Form
    Dim f As New Form
    ctl.Dock = DockStyle.Fill
    f.Controls.Add(ctl)
    f.Show()
    Return f
  End Function

  ''' <summary>
  ''' Walks the whole control tree and joins the text of every string cell of every DataGridView,
  ''' each followed by "|". Non-string values are skipped, and a tree with no grid gives "". The
  ''' tests only use Contains, so row order does not matter.
  ''' </summary>
  Private Shared Function GridText(ByVal ctl As Control) As String
    Dim s As String = ""
    For Each c As Control In ctl.Controls
      If TypeOf c Is DataGridView Then
        For Each r As DataGridViewRow In CType(c, DataGridView).Rows
          For Each cell As DataGridViewCell In r.Cells
            If TypeOf cell.Value Is String Then s &= cell.Value & "|"
          Next
        Next
      End If
      ' The recursion runs for every child, grids included, so a grid nested at any depth is still
      ' found.
      s &= GridText(c)
    Next
    Return s
  End Function

  <Fact>
  Public Sub CallFromTheTrayRingsTheOtherExtensionInPresenceAndEndsInHistory()
    Fixture.SignIn()
    Dim v As New PresenceView
    Dim f As Form = Host(v)
    ' The presence view lists the entities of the DEVICE table through devCommon, with an empty
    ' filter and STATE as the shown field; each item's Tag is a packet, and the test picks out
    ' extension 202 by its ShortName.
    v.Initialize(CType(devCommon, UCClient.Interfaces.IDevice), "DEVICE", New dbFilter, "STATE")
    Dim itm202 As ListViewItem = Nothing
    For Each itm As ListViewItem In v.Items
      If CStr(itm.Tag("ShortName")) = "202" Then itm202 = itm
    Next
    Assert.NotNull(itm202)

    ' Dialing goes through the same action string a tray menu item raises. Ben's presence item
    ' must turn RINGING while this line goes OFFHOOK.
    gTrayMenu.RaiseAction("Dial(Destination=202)", New dbPacket)
    WaitFor(Function() CStr(itm202.Tag("State")) = "RINGING")
    Assert.Equal("RINGING", CStr(itm202.Tag("State")))
    Assert.Equal("OFFHOOK", gDevice.State)

    ' The connection id is looked up with "*" rather than a kept id, so the hangup targets
    ' whatever connection the line holds at that moment.
    gTrayMenu.RaiseAction("Hangup(ConnectionId=" & Telephony().GetConnectionId("*") & ")", New dbPacket)
    WaitFor(Function() CStr(itm202.Tag("State")) = "ONHOOK")
    Assert.Equal("ONHOOK", CStr(itm202.Tag("State")))
    Assert.Equal("ONHOOK", gDevice.State)
    f.Close()

    ' The history is opened only after the call has ended. Its grid may fill later, so the test
    ' polls GridText until 202 appears.
    Dim h As New CallHistory
    f = Host(h)
    h.Initialize(gDevice)
    WaitFor(Function() GridText(h).Contains("202"))
    Assert.Contains("202", GridText(h))
    f.Close()
  End Sub

  <Fact>
  Public Sub ShowCallOfALiveConnectionShowsTheCallInProgress()
    Fixture.SignIn()
    gTrayMenu.RaiseAction("Dial(Destination=203)", New dbPacket)
    WaitFor(Function() gDevice.State = "OFFHOOK")
    ' The id is read only after OFFHOOK, when the connection exists.
    Dim sConnectionId As String = Telephony().GetConnectionId("*")
    ' The call preview's panel raises ShowCall with the Id of the connection it shows.
    Common.RunAction("ShowCall(" & sConnectionId & ")", New dbPacket)
    Dim f As frmCall = Nothing
    ' Each poll scans every open form; if more than one frmCall is open, the last one found is
    ' kept.
    WaitFor(Function()
              For Each fOpen As Form In Application.OpenForms
                If TypeOf fOpen Is frmCall Then f = CType(fOpen, frmCall)
              Next
              Return f IsNot Nothing
            End Function)
    Assert.NotNull(f)
    Assert.Equal("203", f.txtCalled.Text)
    ' 201 is the signed-in user's own extension, the caller of the outgoing call.
    Assert.Equal("201", f.txtCaller.Text)
    f.Close()
    gTrayMenu.RaiseAction("Hangup(ConnectionId=" & sConnectionId & ")", New dbPacket)
    WaitFor(Function() gDevice.State = "ONHOOK")
  End Sub

  <Fact>
  Public Sub DroppedIncomingCallRingsThisPhone()
    Fixture.SignIn()
    ' The file is written outside the drop folder and then moved in, so it appears there already
    ' complete.
    IO.File.WriteAllText(IO.Path.Combine(Fixture.Folder, "call.xml"), "<Call><From>01632960099</From><Name>Jones</Name></Call>")
    IO.File.Move(IO.Path.Combine(Fixture.Folder, "call.xml"), IO.Path.Combine(Fixture.DropFolder, "call.xml"))
    WaitFor(Function() gDevice.State = "RINGING")
    Assert.Equal("RINGING", gDevice.State)
    ' The drop folder consumes the file: it is gone once the call has been played.
    Assert.False(IO.File.Exists(IO.Path.Combine(Fixture.DropFolder, "call.xml")))
    gTrayMenu.RaiseAction("Hangup(ConnectionId=" & Telephony().GetConnectionId("*") & ")", New dbPacket)
    WaitFor(Function() gDevice.State = "ONHOOK")
    Assert.Equal("ONHOOK", gDevice.State)
  End Sub

  <Fact>
  Public Sub CallEventProgramsRunWhenACallRingsAndIsMissedButNotForAnUnansweredOutgoingCall()
    Fixture.SignIn()
    ' A fresh GUID in the file name keeps output from earlier runs from satisfying the Contains
    ' checks.
    Dim sOut As String = IO.Path.Combine(Fixture.Folder, "events-" & Guid.NewGuid().ToString("N") & ".txt")
    For Each sEvent As String In New String() {"Ringing", "Missed"}
      xCombinedSettings.Value("User\Events\Applications\Test" & sEvent & "\Id") = sEvent
      xCombinedSettings.Value("User\Events\Applications\Test" & sEvent & "\Application") = "/bin/sh"
      ' Each program appends its event name and the expanded %RemoteTel% to sOut through sh -c, so
      ' the file records which events fired and for which number.
      xCombinedSettings.Value("User\Events\Applications\Test" & sEvent & "\Parameters") = "-c ""echo " & sEvent & " %RemoteTel% >> " & sOut & """"
    Next
    Try
      ' An outgoing call to 202 is hung up before it is answered; the final assertion checks that
      ' this produced no Missed line.
      Telephony().MakeCall("202")
      Telephony().Hangup("*")
      Assert.True(WaitFor(Function() gDevice.State = "ONHOOK"))
      IO.File.WriteAllText(IO.Path.Combine(Fixture.DropFolder, "ring.xml"), "<Call><From>01632960130</From><Name>Event</Name></Call>")
      Assert.True(WaitFor(Function() IO.File.Exists(sOut) AndAlso IO.File.ReadAllText(sOut).Contains("Ringing 01632960130")), "no Ringing program")
      ' Dropping a Hangup ends the ringing call before it is answered, which must trigger the
      ' Missed program.
      IO.File.WriteAllText(IO.Path.Combine(Fixture.DropFolder, "hangup.xml"), "<Hangup/>")
      Assert.True(WaitFor(Function() IO.File.ReadAllText(sOut).Contains("Missed 01632960130")), "no Missed program")
      Assert.DoesNotContain("Missed 202", IO.File.ReadAllText(sOut))
    Finally
      ' The Finally block removes both program entries so later tests run no programs. It hangs up
      ' only when GetConnectionId still returns a non-empty id.
      xCombinedSettings.SubPacket("User\Events\Applications\TestRinging").RemoveFromParent()
      xCombinedSettings.SubPacket("User\Events\Applications\TestMissed").RemoveFromParent()
      If Telephony().GetConnectionId("*") <> "" Then Telephony().Hangup("*")
    End Try
  End Sub

End Class
