' Shows the selected peer's details and offers call, transfer, message, SMS and history actions
' that fit both that peer's state and the local device state. Selecting a grid row fills the
' header labels and icons and stores the row's packet on Toolbar.Tag. RedrawActions then sets the
' text and Tag of the action buttons and menu items. tsAction_Click dispatches on that Tag, acting
' through m_DeviceT or raising DoAction. Adding or removing peers updates the grid and m_CustomIds
' and then persists them with SaveCustom. Most methods use On Error GoTo with Resume Next, so a
' failing statement is reported through DealError and execution carries on with the next one.
Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl

    'Windows 窗体设计器所必需的

    Private Sub Grid_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Grid.SelectionChanged
        On Error GoTo eh
        Dim xPeer As New UCClient.dbPacket
        Dim StateForward As String

        ' With no selected row, the empty packet created above is used, so every label falls back
        ' to its default. A row whose packet has any "Open" value is also swapped for an empty
        ' packet, because "@@@" comes back only when that key is absent.
        If Grid.SelectedRows.Count > 0 Then
            xPeer = Grid.SelectedRows(0).Tag
            If xPeer.Value("Open", "@@@") <> "@@@" Then
                xPeer = New UCClient.dbPacket
            End If
        End If
        lblCurrentTel.Text = CType(xPeer.Value("CurrentTel", ""), String)
        ' The labels are chained left to right, each starting where the previous one ends, so each
        ' label's text must be set before the next label reads its Right.
        lblName.Left = lblCurrentTel.Right
        lblName.Text = CType(xPeer.Value("Name", ""), String)
        lblDept.Left = lblName.Right
        lblDept.Text = CType(xPeer.Value("Department", ""), String)

        ' "I", "O" and "N" each pick a call-direction icon in any letter case. Any other value,
        ' including an absent one, shows the blank image.
        Select Case UCase(xPeer.Value("DirectionState"))
            Case "I"
                picDirection.Image = My.Resources.CallI
            Case "O"
                picDirection.Image = My.Resources.CallO
            Case "N"
                picDirection.Image = My.Resources.CallN
            Case Else
                picDirection.Image = My.Resources.Blank1
        End Select

        lblContact.Text = CType(xPeer.Value("ContactState", ""), String)

        StateForward = CType(xPeer.Value("ForwardState", "OFF"), String)

        picVM.Visible = IsTrue(CType(xPeer.Value("MessageState"), String))

        ' Forwarding takes precedence over DND. A missing ForwardState defaults to "OFF", so it
        ' counts as not forwarded. For example, "Busy" shows the forward icon with its translated
        ' text, while "off" falls through to the DND check.
        If Len(StateForward) > 0 And UCase(StateForward) <> "OFF" Then
            picForward.Image = My.Resources.ForwardAll16
            lblForward.Text = FenviLor.Translate(xPeer.Value("ForwardState", "OFF"))
        ElseIf IsTrue(CType(xPeer.Value("DndState", "OFF"), String)) Then
            picForward.Image = My.Resources.Dnd16
            lblForward.Text = FenviLor.Translate("DND", False, "", "")
        Else
            picForward.Image = My.Resources.ForwardNone16
            lblForward.Text = ""
        End If

        lblMessage.Text = CType(xPeer.Value("AbsenceText", ""), String)

        ' Each action is enabled only when its target exists: a current telephone number, a
        ' ShortName, or a Mobile number. When m_DeviceT is set, RedrawActions below sets
        ' tsMakeCall.Enabled to True again.
        tsMakeCall.Enabled = Len(lblCurrentTel.Text) > 0
        tsSendMsg.Enabled = Len(xPeer.Value("ShortName")) > 0
        mnuSendSms.Enabled = Len(xPeer.Value("Mobile")) > 0

        ' The absence message takes the forward label's place when there is no forward text;
        ' otherwise it sits 5 pixels to its right.
        If Len(lblForward.Text) = 0 Then
            lblMessage.Left = lblForward.Left
        Else
            lblMessage.Left = lblForward.Right + 5
        End If
        ' tsAction_Click reads this packet back for the history, message and SMS actions.
        Toolbar.Tag = xPeer
        If m_DeviceT IsNot Nothing Then
            RedrawActions(m_DeviceT.State, xPeer)
        End If

        Exit Sub
eh:
        DealError(Err.Description & "  @  PresenceList.Grid_SelectionChanged")
        Resume Next
    End Sub

    Private Sub RedrawActions(ByVal sLocalState As String, ByVal xOther As UCClient.dbPacket)
        On Error GoTo eh
        Dim sName As String
        Dim sState As String

        sName = xOther.Value("ShortName")
        sState = xOther.Value("State")

        tsMakeCall.Enabled = True
        ' The action target is the peer's current telephone number, with ShortName used when
        ' CurrentTel is absent.
        m_ActionTel = xOther.Value("CurrentTel", xOther.Value("ShortName"))

        ' The peer's own ringing state is checked first, so Pickup wins over the local states. It
        ' then falls to Deflect when the local device rings, Consult when it is held or off-hook,
        ' and otherwise MakeCall. Each Tag, uppercased, matches a case in tsAction_Click.
        If sState = "RINGING" Then
            tsMakeCall.Text = FenviLor.Translate("Pickup", False, "", "")
            tsMakeCall.Tag = "Pickup"
            tsTransfer.Enabled = False
            If gSession IsNot Nothing Then
                tsMakeCall.Enabled = (gSession.HasPolicy("Pickup"))
            End If
        ElseIf sLocalState = "RINGING" Then
            tsMakeCall.Text = FenviLor.Translate("Deflect", False, "", "")
            tsMakeCall.Tag = "Deflect"
            tsTransfer.Enabled = False
        ElseIf sLocalState = "HELD" Or sLocalState = "OFFHOOK" Then
            tsMakeCall.Text = FenviLor.Translate("Consult", False, "", "")
            tsMakeCall.Tag = "Consult"
            tsTransfer.Enabled = True
        Else
            tsMakeCall.Text = FenviLor.Translate("Make call", False, "", "")
            tsMakeCall.Tag = "MakeCall"
            tsTransfer.Enabled = False
        End If

        tsTransfer.Tag = "Transfer"
        tsSendMsg.Tag = "SendMsg"

        If gSession IsNot Nothing Then
            tsMakeCall.Visible = gSession.HasPolicy("Control")
            ' mnuTransfer can only be visible in the Consult branch, because that is the only
            ' branch that enables tsTransfer.
            mnuTransfer.Visible = gSession.HasPolicy("Control") And tsTransfer.Enabled
            mnuSendMsg.Visible = gSession.HasPolicy("Messaging") And ExtendedSupport And gSession.User IsNot Nothing
            mnuHistory.Visible = mnuHistory.Enabled And gSession.HasPolicy("OtherHistory") And ExtendedSupport And gSession.User IsNot Nothing
        End If

        ' The context menu items copy the toolbar's text and tags, so both paths reach the same
        ' case in tsAction_Click.
        mnuMakeCall.Text = tsMakeCall.Text
        mnuMakeCall.Tag = tsMakeCall.Tag
        mnuTransfer.Tag = tsTransfer.Tag
        mnuSendMsg.Enabled = tsSendMsg.Enabled
        mnuSendMsg.Tag = tsSendMsg.Tag
        mnuSendSms.Tag = "SendSms"
        mnuHistory.Tag = "History"
        Exit Sub
eh:
        DealError(Err.Description & "  @  PresenceList.RedrawActions")
        Resume Next
    End Sub

    Private Sub tsAction_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsSendMsg.Click, mnuHistory.Click, mnuSendSms.Click, tsMakeCall.Click, mnuMakeCall.Click, tsTransfer.Click, mnuTransfer.Click, mnuSendMsg.Click
        On Error GoTo eh
        Dim oPacket As UCClient.dbPacket
        Dim sOtherDN As String

        If m_DeviceT Is Nothing Then Exit Sub

        ' The Tag is read late-bound and uppercased, so "MakeCall" matches "MAKECALL". An unknown
        ' or empty tag does nothing.
        Select Case UCase(sender.tag)

            Case "MAKECALL"
                m_DeviceT.MakeCall(m_ActionTel)
            Case "PICKUP"
                m_DeviceT.Pickup(m_ActionTel)
            Case "DEFLECT"
                m_DeviceT.Deflect("*", m_ActionTel)
            Case "CONSULT"
                m_DeviceT.SetupTransfer("*", m_ActionTel)
            Case "TRANSFER"
                m_DeviceT.TransferBlind("*", m_ActionTel)

            Case "HISTORY"
                oPacket = Toolbar.Tag
                If oPacket Is Nothing Then Exit Sub
                sOtherDN = oPacket.Value("Id")
                ' The packet's Type decides which filter key receives the id. Any other type
                ' abandons the history request without raising an event.
                Select Case UCase(oPacket.Value("Type"))
                    Case "DEVICE"
                        oPacket.Value("Filter\DeviceId") = sOtherDN
                    Case "USER"
                        oPacket.Value("Filter\UserId") = sOtherDN
                    Case "DEVUC.USER"
                        ' Appending the marker guarantees that InStr finds a match, and
                        ' CompareMethod.Text ignores case. For "Dev1/User:42" the match is at 6,
                        ' so Mid starts at 11 and returns "42". An id without the marker returns
                        ' "".
                        oPacket.Value("Filter\UserId") = Mid(sOtherDN, InStr(sOtherDN & "User:", "User:", CompareMethod.Text) + 5)
                    Case "DEVUC.DEVICE"
                        oPacket.Value("Filter\DeviceId") = Mid(sOtherDN, InStr(sOtherDN & "Device:", "Device:", CompareMethod.Text) + 7)
                    Case Else
                        Exit Sub
                End Select
                RaiseEvent DoAction("OtherHistory(,Name=" & oPacket.Value("Name") & ")", oPacket)

            Case "SENDMSG"
                oPacket = Toolbar.Tag
                If oPacket Is Nothing Then Exit Sub
                ' An offline peer with a telephone number is messaged at that number. Otherwise
                ' the message goes to its ShortName.
                If UCase(oPacket.Value("State")) = "OFFLINE" And Len(oPacket.Value("CurrentTel")) > 0 Then
                    RaiseEvent DoAction("Message(,Destination=" & oPacket.Value("CurrentTel") & ")", oPacket)
                Else
                    RaiseEvent DoAction("Message(,Destination=" & oPacket.Value("ShortName") & ")", oPacket)
                End If

            Case "SENDSMS"
                oPacket = Toolbar.Tag
                If oPacket Is Nothing Then Exit Sub
                ' The SMS request passes no packet, only the mobile number inside the command
                ' string.
                RaiseEvent DoAction("Message(,Destination=" & oPacket.Value("Mobile") & ")", Nothing)

        End Select

        Exit Sub
eh:
        DealError(Err.Description & "  @  PresenceList.tsAction_Click")
        Resume Next
    End Sub

    Private Sub m_Device_DeviceEvent(ByVal Packet As UCClient.dbPacket) Handles m_Device.DeviceEvent

        On Error GoTo eh

        Select Case UCase(Packet.Value("Event"))

            Case "READY"

                ' BeginInvoke returns at once and runs Initialize later on the control's UI thread
                ' with the current m_Device and m_View. NOTREADY is accepted but does nothing.
                BeginInvoke(New InitializeDev_Delegate(AddressOf Initialize), New Object() {m_Device, m_View})

            Case "NOTREADY"

        End Select
        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.m_Device_DeviceEvent")
        Resume Next
    End Sub

    Private Sub m_Device_PendingEvent(ByVal Result As UCClient.dbResult) Handles m_Device.PendingEvent

        On Error GoTo eh
        Dim sMsg As String

        ' When called off the UI thread, the handler posts itself back with the same result and
        ' returns. The second call then runs the rest on the UI thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_PendingEvent(AddressOf m_Device_PendingEvent), New Object() {Result})
            Exit Sub
        End If

        ' Only a finished, failed result with non-empty error text reaches pnlTransparent.
        If Result.Success Or Result.Pending Then Exit Sub

        sMsg = Result.ErrorText

        If Len(sMsg) = 0 Then
            Exit Sub
        End If

        pnlTransparent.Init(sMsg)

        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.m_Device_PendingEvent")
        Resume Next
    End Sub

    Private Sub tsAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsAdd.Click
        On Error GoTo eh
        Dim oForm As New frmSelectPeers
        Dim oResult As UCClient.dbResult
        Dim oValues As New UCClient.dbValues
        Dim oPacket As UCClient.dbPacket

        ' The connection check applies only when not first party, and it disables the button until
        ' the list is initialised again (InitVars).
        If Not m_FirstParty Then
            If gSession IsNot Nothing Then
                If Not gSession.Connected Then
                    tsAdd.Enabled = False
                    Exit Sub
                End If
            End If
        End If

        If m_Device IsNot Nothing Then
            oForm.Device = m_Device
        End If

        ' Each selected entity is added by its Id. With an empty selection, the list is still
        ' saved.
        oResult = oForm.AttemptSelect("", Nothing, True)

        For Each oPacket In oResult.Entities
            AddPeer(oPacket.Id)
        Next

        SaveCustom()

        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.tsAdd_Click")
        Resume Next
    End Sub

    Sub ClearGrid()
        On Error GoTo eh
        Dim x As Integer

        ' Every row Tag that implements IDisposable is disposed before Rows.Clear drops the rows.
        For x = 0 To Grid.RowCount - 1
            Dim oDisposable As IDisposable = TryCast(Grid.Rows(x).Tag, IDisposable)
            If oDisposable IsNot Nothing Then oDisposable.Dispose()
        Next

        Grid.Rows.Clear()

        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.ClearGrid")
        Resume Next

    End Sub

    'UserControl 覆盖 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' ClearGrid runs only for an explicit dispose. The Finally block makes sure the
                ' base Dispose runs even if cleanup throws.
                ClearGrid()
            End If
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Public Sub mnuView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuViewCustom.Click, mnuViewExts.Click, mnuViewUsers.Click

        On Error GoTo eh

        Dim xType As String = "CUSTOM"

        ' Concatenating "" turns a missing Tag into an empty string before uppercasing.
        m_Group = UCase(sender.tag & "")
        mnuViewCustom.Checked = False
        mnuViewExts.Checked = False
        mnuViewUsers.Checked = False
        ' Only the clicked item stays checked. The view type comes from that item, and CUSTOM is
        ' kept when it is neither the extensions nor the users item.
        sender.checked = True

        If mnuViewExts.Checked Then
            xType = "EXTENSION"
        ElseIf mnuViewUsers.Checked Then
            xType = "USER"
        End If

        ' m_Mode chooses which Initialize overload rebuilds the list. Any other mode hides the
        ' View menu instead.
        Select Case m_Mode
            Case "FILTER"
                Initialize(xType, New UCClient.dbFilter)
            Case "DEVICE"
                Initialize(CType(m_Device, UCClient.Interfaces.IDeviceTelephony), xType)
            Case Else
                mnuView.Visible = False
        End Select

        SaveCustom()

        ' The control is resized explicitly so that the layout fits the rebuilt list.
        PresenceList_Resize(Nothing, Nothing)

        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.mnuView_Click")
        Resume Next
    End Sub

    Private Sub tsRemove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsRemove.Click
        Dim oPeer As UCClient.Peer
        Dim oRow As System.Windows.Forms.DataGridViewRow

        On Error GoTo eh

        If Grid.SelectedRows.Count = 0 Then Exit Sub

        For Each oRow In Grid.SelectedRows
            oPeer = TryCast(oRow.Tag, UCClient.Peer)
            ' Rows whose Tag is not a Peer are skipped and stay in the grid.
            If oPeer Is Nothing Then Continue For
            ' The handlers are detached before disposal, so the removed peer no longer calls
            ' Peer_Updated or Peer_Removed.
            RemoveHandler oPeer.Updated, AddressOf Peer_Updated
            RemoveHandler oPeer.Removed, AddressOf Peer_Removed
            If TypeOf oRow.Tag Is IDisposable Then

                oRow.Tag.dispose()

            End If
            Grid.Rows.Remove(oRow)
            ' Ids are kept as "id," entries: removing "a" from "a,b," leaves "b,". The leading comma
            ' keeps "12" from matching inside "112,".
            m_CustomIds = Mid(Replace("," & m_CustomIds, "," & oPeer.Id & ",", ","), 2)
        Next

        If Not m_NoRescan Then Rescan()
        ' An empty grid resets the id list completely, whatever ids remained in the string.
        If Grid.Rows.Count = 0 Then m_CustomIds = ""

        SaveCustom()

        Exit Sub
eh:
        DealError(Err.Description & " @ PresenceList.tsRemove_Click")
        Resume Next
    End Sub
End Class
