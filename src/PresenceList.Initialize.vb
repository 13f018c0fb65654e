' Loads the presence grid in one of three ways: a saved custom list of ids, a session query for
' DEVICE, USER or EXTENSION entities, or the peers and entities seen from a telephony device whose
' capabilities hide columns and menus. Every path calls PresenceList_Disposed first, sets m_Mode
' and m_View, and fills rows through AddPeer or Devices_Added. While rows are added in bulk,
' m_NoRescan holds back regrouping; InitVars then styles group rows, groups and sorts once, and
' attaches the ring timer. Devices_Added and Devices_Removed also handle the Added and Removed
' events of m_Devices and m_Peers, and move those calls onto the UI thread.
Imports UCClient
Imports UCClient.Interfaces

Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl

    Public WithEvents mnuSendMsg As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents mnuHistory As System.Windows.Forms.ToolStripMenuItem

    Public ExtendedSupport As Boolean = False
    Public Columns As String = ""
    Private m_FirstParty As Boolean = False
    ''' <summary>
    ''' While True, Devices_Added skips GroupAndSort, so a bulk load is grouped and sorted once
    ''' instead of once per row.
    ''' </summary>
    Private m_NoRescan As Boolean = False
    Private m_Group As String = ""
    Private m_Sort As String = "COLCURRENTTEL"
    Private m_Mode As String = ""
    Private m_View As String = ""
    Private m_ActionId As String = ""
    Private m_ActionTel As String = ""
    ''' <summary>
    ''' Comma-separated peer ids; the loops that read it split on commas and skip empty items.
    ''' </summary>
    Private m_CustomIds As String = ""
    ''' <summary>
    ''' Elements 1 to 3 are filled in the constructor from the toolbar button widths.
    ''' </summary>
    Private m_ActionWidth(3) As Integer
    Private m_NoSave As Boolean = True

    Public Sub New()

        ' The Me.InitializeComponent call is required for Windows Form designer support.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_ActionWidth(1) = tsMakeCall.Width
        m_ActionWidth(2) = tsTransfer.Width
        m_ActionWidth(3) = tsSendMsg.Width

        Me.pnlTransparent.BringToFront()

    End Sub

    Public Overloads Sub Initialize()

        ' A runtime error jumps to done, is reported through DealError, and Resume Next continues
        ' with the statement after the one that failed, so the rest of the setup still runs.
        On Error GoTo done

        ' Returns before PresenceList_Disposed, so with no session the control keeps whatever it
        ' showed before.
        If gSession Is Nothing Then Exit Sub

        PresenceList_Disposed()
        m_Mode = ""
        m_View = "CUSTOM"

        Me.mnuView.Visible = False

        m_Device = devCommon
        m_DeviceT = gDevice
        Me.tsActions.Visible = False
        Me.lblBorder.Visible = False
        ' Places the panel 75 px above the bottom and ends the grid 74 px above it; with Height
        ' 400 and Grid.Top 30, pnlPeer.Top is 325 and Grid.Height is 296.
        Me.pnlPeer.Top = Me.Height - 75
        Me.Grid.Height = Me.Height - Me.Grid.Top - 74

        Me.tsAdd.Visible = True
        Me.tsRemove.Visible = True

        ' The saved custom list is shown; its ids are cleared first so that AddPeer adds them.
        Call LoadCustom()
        ' An empty m_CustomIds yields one empty item, which the Len test skips; "a,,b" calls
        ' AddPeer("a") and AddPeer("b").
        Dim sId As String, sIds() As String = Split(m_CustomIds, ",")
        m_CustomIds = ""
        For Each sId In sIds
            If Len(sId) Then AddPeer(sId)
        Next

        Call InitVars()

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.Initialize")
        Resume Next
    End Sub

    ''' <summary>
    ''' The caller's Filter object is stored and, for EXTENSION, changed in place.
    ''' </summary>
    Overloads Sub Initialize(ByVal sEntityType As String, ByVal Filter As dbFilter)

        On Error GoTo done
        Dim mesg As dbPacket
        Dim fields As dbFields
        Dim sField As String = ""

        If gSession Is Nothing Then Exit Sub

        PresenceList_Disposed()
        m_DeviceT = gDevice
        m_View = UCase(sEntityType)

        Me.tsActions.Visible = False
        Me.lblBorder.Visible = False
        Me.pnlPeer.Top = Me.Height - 75
        Me.Grid.Height = Me.Height - Me.Grid.Top - 74

        Select Case UCase(sEntityType)
            Case "DEVICE" : sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
            Case "EXTENSION"
                sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
                ' Extensions are queried as DEVICE entities with ClassType set to "DE" and a
                ' second "DA" entry added; m_View keeps "EXTENSION" while m_EntityType becomes
                ' "DEVICE".
                sEntityType = "DEVICE"
                Filter.Value("ClassType") = "DE"
                Filter.Add("ClassType", "DA")
            Case "USER" : sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
            ' An unknown type leaves the list empty; LoadCustom and InitVars do not run.
            Case Else : Exit Sub
        End Select

        Me.tsAdd.Visible = False
        Me.tsRemove.Visible = False

        m_EntityType = sEntityType
        m_Filter = Filter
        fields = New dbFields(sField)
        ' Requests an extra sp_<type>_Hide field, e.g. sp_USER_Hide; Devices_Added drops any
        ' packet whose Hide value is true.
        fields.Add("sp_" & sEntityType & "_" & "Hide", "''")

        m_Devices = gSession.dbGetEntities(sEntityType, m_Filter, fields, True)

        m_Mode = "FILTER"
        m_NoRescan = True

        If Not m_Devices Is Nothing Then
            For Each mesg In m_Devices
                Me.Devices_Added(mesg.Id, mesg)
            Next
        End If

        m_NoRescan = False

        Call LoadCustom()
        Call InitVars()

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.Initialize2")
        Resume Next
    End Sub

    Overloads Sub Initialize(ByVal Device As IDeviceTelephony, ByVal sView As String)
        Dim SubMesg As dbPacket
        Dim DevMesg As dbPacket
        Dim fields As dbFields
        Dim mesgArray() As String
        Dim mesg As dbPacket
        Dim sField As String

        On Error GoTo done

        PresenceList_Disposed()

        ' A failed assignment to m_Device is skipped silently, while the m_DeviceT assignment is
        ' back under the done handler.
        On Error Resume Next
        m_Device = Device     ' first party device

        On Error GoTo done
        m_DeviceT = Device     ' first party device

        ' With no device, the control falls back to the parameterless overload, which shows the
        ' custom list.
        If m_Device Is Nothing Then
            Call Initialize()
            Exit Sub
        End If

        DevMesg = m_Device.GetProperty("Capabilities")
        ' An empty packet stands in for missing capabilities, so the later Value lookups have an
        ' object to read.
        If DevMesg Is Nothing Then DevMesg = New dbPacket

        Me.tsActions.Visible = True
        Me.lblBorder.Visible = True

        Me.tsAdd.Visible = False
        Me.tsRemove.Visible = False

        ' Capability columns are hidden only for first-party devices whose ShortName is not
        ' DEVEQUIPMENT.DEVICE; headers are blanked as well as hidden.
        If IsTrue(DevMesg.Value("FirstParty")) Then
            m_FirstParty = True

            If UCase(m_Device.GetProperty("ShortName")) <> "DEVEQUIPMENT.DEVICE" Then
                If IsFalse(DevMesg.Value("UserState")) Then
                    Me.colUserState.Visible = False
                    Me.colUserState.HeaderText = ""
                    Me.mnuSortUserState.Visible = False
                End If
                If IsFalse(DevMesg.Value("AgentState")) Then
                    Me.colAgentState.Visible = False
                    Me.colAgentState.HeaderText = ""
                    Me.mnuSortAgentState.Visible = False
                End If
                If IsFalse(DevMesg.Value("VM")) Then
                    Me.colMessageState.Visible = False
                    Me.colMessageState.HeaderText = ""
                End If

                If IsFalse(DevMesg.Value("AbsenceText")) Then
                    Me.colMessage.Visible = False
                    Me.colMessage.HeaderText = ""
                End If


                If IsFalse(DevMesg.Value("Departments")) Then
                    Me.mnuSortDept.Visible = False
                    Me.colDepartment.Visible = False
                    Me.colDepartment.HeaderText = ""
                End If
                If IsFalse(DevMesg.Value("Extensions")) Then
                    Me.mnuView.Visible = False
                    ' Without the Extensions capability, the view is forced to CUSTOM, so the Case
                    ' Else branch below is taken.
                    sView = "CUSTOM"
                    Me.colContactState.Visible = False
                    Me.colContactState.HeaderText = ""
                End If
                Me.GroupByToolStripMenuItem.Visible = False

            End If

        Else
            ' With a session that is not connected, the Custom item is shown; once connected, the
            ' CustomPresence policy decides.
            If gSession Is Nothing OrElse Not gSession.Connected Then
                Me.mnuViewCustom.Visible = Not (gSession Is Nothing)
            Else
                Me.mnuViewCustom.Visible = gSession.HasPolicy("CustomPresence")
            End If
        End If
        If Not gSession.HasPolicy("OtherHistory") Then
            Me.colContactState.Visible = False
            Me.colContactState.HeaderText = ""
        End If

        m_Mode = "DEVICE"

        m_View = UCase(sView)
        Call LoadCustom()
        ' sView is taken back from m_View after LoadCustom, so whatever view LoadCustom leaves in
        ' m_View chooses the branch below.
        sView = m_View

        Select Case UCase(sView)
            Case "DEVICE", "USER", "EXTENSION"

                m_Filter = New UCClient.dbFilter
                Me.tsAdd.Visible = False
                Me.tsRemove.Visible = False

                m_NoRescan = True
                ' The peer path is taken for first-party devices, or when the command line
                ' contains Demo1 in any case, since a nonzero InStr counts as True.
                If m_FirstParty Or InStr(Command(), "Demo1", CompareMethod.Text) Then
                    ' AddPeer records every peer of the view in m_CustomIds; the saved custom list
                    ' is put back afterwards so that SaveCustom keeps it.
                    Dim sCustomIds As String = m_CustomIds
                    m_CustomIds = ""
                    mesg = m_Device.GetPeers(New dbFilter("PeerType", sView))
                    For Each SubMesg In mesg.SubPackets
                        Call AddPeer(SubMesg.Id)
                    Next
                    ' Created after the initial peers are added, so later changes arrive through
                    ' the m_Peers Added and Removed handlers.
                    m_Peers = New Peers(m_Device, sView)
                    m_CustomIds = sCustomIds

                Else
                    ' Same query as the filter overload, but on a new empty filter and with an
                    ' extra sp_<view>_Mobile field.
                    Select Case m_View
                        Case "DEVICE"
                            sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
                        Case "EXTENSION"
                            sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
                            sView = "DEVICE"
                            Me.m_Filter.Value("ClassType") = "DE"
                            m_Filter.Add("ClassType", "DA")
                        Case "USER"
                            sField = "Id,ShortName,Name,Department,State,UserState,AgentState,DirectionState,ContactState,DndState,ForwardState,MessageState,CurrentTel,AbsenceText"
                        Case Else : Exit Sub
                    End Select

                    m_EntityType = sView
                    fields = New dbFields(sField)
                    fields.Add("sp_" & sView & "_" & "Hide", "''")
                    Call fields.Add("sp_" & sView & "_" & "Mobile", "''")

                    m_Devices = gSession.dbGetEntities(sView, m_Filter, fields, True)
                    If Not m_Devices Is Nothing Then
                        For Each mesg In m_Devices
                            Devices_Added(mesg.Id, mesg)
                        Next
                    End If

                End If
                m_NoRescan = False

            Case Else

                mesg = New dbPacket

                Me.tsAdd.Visible = True
                Me.tsRemove.Visible = True

                m_NoRescan = True

                'get custom list
                For Each SubMesg In mesg.SubPackets
                    Call AddPeer(SubMesg.Id)
                Next

                ' Copied and emptied first, because AddPeer records each id back into m_CustomIds.
                Dim ids As String = m_CustomIds
                m_CustomIds = ""
                mesgArray = ids.Split(","c)
                For Each sId As String In mesgArray
                    If Len(sId) Then
                        Call AddPeer(sId)
                    End If
                Next

                m_NoRescan = False
        End Select

        Call InitVars()

        ' Uses sView after any mapping: EXTENSION taken through the query branch has become
        ' "DEVICE", so the SMS item stays hidden, while on the peer path it stays "EXTENSION" and
        ' may show.
        mnuSendSms.Visible = ExtendedSupport And IsTrue(DevMesg.Value("Sms", Nothing)) And UCase(sView) <> "DEVICE"

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.Initialize3")
        Resume Next
    End Sub

    Private Sub InitVars()

        On Error GoTo done

        ' Built from a copy of the grid's default style, so the bold font and fixed selection
        ' colours do not change ordinary cells.
        StyleGroup = New DataGridViewCellStyle(Grid.DefaultCellStyle)
        StyleGroup.Font = New Font(StyleGroup.Font, FontStyle.Bold)
        StyleGroup.SelectionBackColor = Color.White
        StyleGroup.SelectionForeColor = Color.Black
        StyleGroup.Alignment = DataGridViewContentAlignment.BottomLeft

        If Not gSession Is Nothing Then
            Me.BottomToolStripMenuItem.Enabled = gSession.HasPolicy("OtherHistory")
        End If

        ' The single regroup that bulk loads leave for last; the first row is then selected if any
        ' row exists.
        GroupAndSort("", "")
        If Me.Grid.RowCount > 0 Then Me.Grid.Rows(0).Selected = True

        mnuSendMsg.Visible = False
        Me.tsAdd.Enabled = True

        RingTimer.AttachEvent(AddressOf RingTimer_Tick)

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.InitVars")
        Resume Next
    End Sub
    Private Sub Devices_Added(ByVal sEntityId As String, ByVal EntityOrPeer As UCClient.dbPacket) Handles m_Devices.Added, m_Peers.Added

        On Error GoTo done

        Dim iRow As DataGridViewRow = New DataGridViewRow, iIndex As Integer
        ' Events can arrive on another thread; BeginInvoke queues the same call on the UI thread
        ' and returns at once.
        If MyBase.InvokeRequired Then
            Me.BeginInvoke(New Delegate_Devices_Added(AddressOf Devices_Added), sEntityId, EntityOrPeer)
            Exit Sub
        End If

        ' The Hide check runs before any cells are created, so a hidden entity leaves no trace in
        ' the grid.
        If IsTrue(EntityOrPeer.Value("Hide")) Then
            Exit Sub
        End If

        iRow.CreateCells(Grid)

        iRow.Tag = EntityOrPeer
        ' The row keeps its packet as Tag, and Type marks it with the current m_EntityType for
        ' later lookups.
        iRow.Tag("Type") = m_EntityType

        iIndex = Grid.Rows.Add(iRow)
        Me.RedrawRow(Grid.Rows(iIndex))

        If Not m_NoRescan Then Me.GroupAndSort("", "")

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.Devices_Added")
        Resume Next
    End Sub

    Private Sub Devices_Removed(ByVal sEntityId As String) Handles m_Devices.Removed, m_Peers.Removed
        Dim iRow As DataGridViewRow
        On Error GoTo done

        If MyBase.InvokeRequired Then
            Me.BeginInvoke(New Delegate_Removed(AddressOf Devices_Removed), sEntityId)
            Exit Sub
        End If

' Removing a row during For Each invalidates the enumerator, so after dropping a row with no Tag
' the scan restarts from the top. Untagged rows met before the matching row are purged.
again:
        For Each iRow In Me.Grid.Rows
            If iRow.Tag Is Nothing Then
                Grid.Rows.Remove(iRow)
                GoTo again
            ElseIf iRow.Tag.id = sEntityId Then
                Me.Grid.Rows.Remove(iRow)
                Exit For
            End If
        Next
        ' Regroups even when no row matched, so grouping still reflects any untagged rows that
        ' were purged.
        Me.GroupAndSort("", "")

        Exit Sub
done:
        DealError(Err.Description & "  @  PresenceList.Devices_Removed")
        Resume Next
    End Sub
End Class
