' Shows users, devices or individual peers in a ListView, each with a state icon; in operator mode
' it owner-draws two-line tiles that show several states at once. Initialize loads the items from
' one of three sources: the comma list of custom peer ids, the device's GetPeers call, or a live
' Entities query. After loading, added, updated and removed events all pass through Devices_Added,
' Devices_Updated and Devices_Removed. These call RedrawItem, which sets each item's text, group
' and an image index cached by PictureIndex. A shared ring timer blinks ringing and held items,
' and a right-click menu turns the selected item's packet into telephony calls, session commands
' or DoAction events. Most routines send errors to DealError and resume at the next statement.
Imports UCClient
Imports UCClient.Interfaces
Imports System.ComponentModel
''' <summary>
''' PresenceView, a flexible control for showing a list of users or devices with their state icons.
''' </summary>
Public Class PresenceView

    ''' <summary>
    ''' Read only by RedrawActions, where it is ANDed with the Messaging and OtherHistory policy
    ''' checks and with a logged-in session user.
    ''' </summary>
    Public ExtendedSupport As Boolean = True ' Show user Policy-specific options on the context menu
    ''' <summary>
    ''' ResizeTileWidth reads this to pick the width rule, and PresenceView_DrawItem reads it to
    ''' widen the tile to each Name it draws when set to FitText.
    ''' </summary>
    Public SizeMode As TileSizeMode = TileSizeMode.FitText
    Public AutoWidth As Boolean = True
    ''' <summary>
    ''' Any value above 0 lets DrawItem keep a LastChange time, but only 2 prints the elapsed m:ss
    ''' text. At 0 RingTimer_Tick also stops repainting tiles on every tick.
    ''' </summary>
    Public ShowDuration As Integer = 2 ' 2=show the duration since the last state change, 0=don't show
    Public CustomImages As Boolean = False
    Public ShowActions As Boolean = False
    ''' <summary>
    ''' Set only when the picture type is OPERATOR or ALL. It turns on owner drawing and makes
    ''' RingTimer_Tick keep an AltState value on each packet.
    ''' </summary>
    Private m_OperatorMode As Boolean = False ' Show several states per item
    ''' <summary>
    ''' Recomputed from FontHeight in PresenceView_FontChanged; it is used both for the tile size
    ''' and for the row count in FitAll mode.
    ''' </summary>
    Private TileHeight As Integer = 38
    ''' <summary>
    ''' Vertical pixel offset of a tile's second line; after a font change it becomes FontHeight +
    ''' 4.
    ''' </summary>
    Private m_SecondOffset As Integer = 20

    Private WithEvents m_Device As IDevicePeers
    Private m_DeviceT As IDeviceTelephony
    ''' <summary>
    ''' Written by RedrawActions when the context menu opens and read by tsAction_Click, so a menu
    ''' action always dials the number chosen for the item the menu was built for.
    ''' </summary>
    Private m_ActionTel As String = ""
    ''' <summary>
    ''' Ids of custom peers, each followed by a comma, e.g. "101,102,". AddPeer tests for duplicates
    ''' against it, and Initialize rebuilds a CUSTOM list from it.
    ''' </summary>
    Private m_CustomIds As String = ""
    ''' <summary>
    ''' Set from the device's Capabilities in Initialize. It selects the GetPeers loading path and
    ''' hides the forward, DND, profile and separator menu entries.
    ''' </summary>
    Private m_FirstParty As Boolean = False
    Private m_TileWidth As Integer = 160
    Private WithEvents m_Devices As Entities
    Private m_EntityType As String
    Private m_PictureType As String
    ''' <summary>
    ''' Kept so that Reinitialize can repeat the same query.
    ''' </summary>
    Private m_Filter As dbFilter
    ''' <summary>
    ''' m_ImageList1 holds the 16-pixel images and m_ImageList2 the larger ones under the same keys.
    ''' PictureIndex always adds to both together, so an index taken from one list is valid in the
    ''' other.
    ''' </summary>
    Private m_ImageList1 As New ImageList
    Private m_ImageList2 As New ImageList
    Private m_Font1 As Font = Nothing
    Private m_Font2 As Font = Nothing
    Private m_Group As String = ""
    ''' <summary>
    ''' GroupAndSort normalises this value, stripping the "col" prefix and uppercasing it before
    ''' use.
    ''' </summary>
    Private m_Sort As String = "colShortName"
    ''' <summary>
    ''' While True, RedrawItem and Redraw return at once. Initialize sets it during loading so that
    ''' every added item is not redrawn separately.
    ''' </summary>
    Private m_NoRedraw As Boolean = False
    Private Const InitialWidth As Integer = 140
    ''' <summary>
    ''' Width reserved for ShortName before Name on a tile. DrawItem only ever increases it, and
    ''' PresenceView_FontChanged resets it to 25.
    ''' </summary>
    Private m_NameOffset As Integer = 25
    ''' <summary>
    ''' Raised for history and message requests. sAction is a text command such as
    ''' "Message(,Destination=...)"; xValues is the item's packet, or Nothing for SMS.
    ''' </summary>
    Public Event DoAction(ByVal sAction As String, ByVal xValues As dbPacket)

    ''' <summary>
    ''' Initialize the PresenceView for initial use, and for a new entity type or Filter
    ''' </summary>
    ''' <param name="sEntityType">USER, DEVICE, EXTENSION or CUSTOM</param>
    ''' <param name="Filter"></param>
    ''' <param name="sPictureType">STATE, USERSTATE, etc. or OPERATOR / ALL for the operator tiles</param>
    Public Sub Initialize(ByVal _Device As IDevice, ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)
        ' Casts the same device object to both the peer and the telephony interface, keeps them
        ' for the GetPeers path and the menu actions, then runs the main Initialize.
        On Error GoTo Overrun

        m_Device = DirectCast(_Device, IDevicePeers)
        m_DeviceT = DirectCast(_Device, IDeviceTelephony)
        Initialize(sEntityType, Filter, sPictureType)
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Initialize2")
        Resume Next
    End Sub
    ''' <summary>
    ''' BeginInvoke queues a fresh Initialize on the UI thread and returns at once, so this can be
    ''' called from a device event. In operator mode "Operator" is passed instead of m_PictureType,
    ''' because Initialize replaced m_PictureType with the expanded state list and only the literal
    ''' OPERATOR or ALL turns operator mode back on.
    ''' </summary>
    Public Sub Reinitialize()
        On Error GoTo Overrun

        BeginInvoke(New InitializeDev_Delegate(AddressOf Initialize), m_Device, m_EntityType, m_Filter, IIf(m_OperatorMode, "Operator", m_PictureType))
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Reinitialize")
        Resume Next
    End Sub
    ''' <summary>
    ''' Rebuilds the whole view. It resets the handlers and image lists, decides first-party and
    ''' operator mode, and builds the query column list. It then clears the items and loads them,
    ''' with redrawing suppressed, through one of three paths. Finally it reattaches the ring timer
    ''' and runs one GroupAndSort and one width pass. With no session it exits before changing
    ''' anything.
    ''' </summary>
    Public Sub Initialize(ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)
        On Error GoTo Overrun

        Dim sColumns As String = ""

        ' Dispose event handlers and image lists
        If gSession Is Nothing Then Exit Sub
        ' Running the Disposed handler here drops the previous Entities subscription and ring
        ' timer handler, so repeated Initialize calls do not stack handlers.
        PresenceView_Disposed()

        ' A Filter is always present from here on, so the EXTENSION case below can add fields to
        ' it.
        If Filter Is Nothing Then Filter = New dbFilter
        If Len(sPictureType) = 0 Then sPictureType = "STATE"

        ' Set first party mode based on endpoint capabilities
        Dim xCapabilities As dbPacket
        If m_Device IsNot Nothing Then
            xCapabilities = DirectCast(m_Device.GetProperty("Capabilities"), dbPacket)
            ' Nothing in Initialize sets m_FirstParty back to False, so once a device reports
            ' FirstParty it stays on for later calls.
            If xCapabilities IsNot Nothing AndAlso IsTrue(xCapabilities("FirstParty")) Then
                m_FirstParty = True
            End If
        End If

        ' Set Operator mode and assign the PictureType to State, UserState, etc
        m_PictureType = UCase(sPictureType)
        ' The comparison runs after UCase, so "operator" or "All" also switch operator mode on.
        m_OperatorMode = (m_PictureType = "OPERATOR" Or m_PictureType = "ALL")
        If m_OperatorMode = True Then
            ' Every state named here becomes a query column, and PictureIndex keys its images by
            ' this whole comma list.
            m_PictureType = "State,UserState,AgentState,DirectionState,MessageState,ForwardState,DndState,AbsenceText,ContactState"
            ChangeView(View.Tile)
            ' The large list's image height is set to the tile height, so tile icons fill the
            ' tile.
            m_ImageList2.ImageSize = New Size(36, TileHeight)
            m_ImageList2.ColorDepth = ColorDepth.Depth32Bit
        End If
        ' The bold font is used for the first line (ShortName and Name), the font one point
        ' smaller for the second line and the duration.
        m_Font1 = New Font(Font, FontStyle.Bold)
        m_Font2 = New Font(Font.FontFamily, Font.Size - 1)
        TileSize = New Size(InitialWidth, TileHeight)
        OwnerDraw = m_OperatorMode

        ' Build the columns string for the dbGetEntities call to use
        Select Case UCase(sEntityType)
            Case "DEVICE"
                ' The picture type is appended as the state column; in operator mode that is the
                ' full comma list of states.
                sColumns = "Id,ShortName,Name,Department," & m_PictureType
            Case "EXTENSION"
                sColumns = "Id,ShortName,Name,Department," & m_PictureType
                ' An EXTENSION is queried as a DEVICE limited to ClassType "DE". m_EntityType is
                ' saved as DEVICE afterwards, so image keys and history filters treat it as a
                ' device.
                sEntityType = "DEVICE"
                Filter("ClassType") = "DE"
            Case "USER"
                sColumns = "Id,ShortName,Name,Department,CurrentTel," & m_PictureType
        End Select

        ' Only lists created by PresenceView_Disposed carry the CUSTOM tag, so image lists
        ' assigned in the designer that already hold images stay attached.
        If m_ImageList1.Tag & "" = "CUSTOM" Then
            Me.SmallImageList = m_ImageList1
            Me.LargeImageList = m_ImageList2
            Me.StateImageList = m_ImageList1
        End If
        ' Items are cleared before loading, so every source path starts from an empty list.
        Items.Clear()

        ' Save these because the Entities_Updated event will need them to refresh specific items
        m_EntityType = sEntityType : m_Filter = Filter

        m_NoRedraw = True
        Dim sIds() As String
        If UCase(sEntityType) = "CUSTOM" Then
            ' Add the peers one-at-a-time from the current PeerIds list
            sIds = m_CustomIds.Split(","c)
            ' AddPeer skips ids already listed, so the list is emptied before they are added again.
            m_CustomIds = ""
            ' Empty entries, such as the one after the trailing comma, are skipped.
            For Each sId As String In sIds
                If Len(sId) Then AddPeer(sId)
            Next
        ElseIf m_FirstParty Or InStr(Command(), "Demo1", CompareMethod.Text) Then
            ' Use the REST call for firstparty operation, or with the Demo1 parameter
            Dim xPeers As dbPacket = m_Device.GetPeers(New dbFilter("PeerType", sEntityType))
            ' This path runs when the device is first-party or "Demo1" appears anywhere in the
            ' command line, matched without regard to case. Each returned subpacket's Id goes
            ' through AddPeer, which loads its Peer record and subscribes to its changes.
            For Each sub_xpacket As dbPacket In xPeers.SubPackets
                AddPeer(sub_xpacket.Id)
            Next
        Else
            ' Use dbGetEntities with the state column names
            m_Devices = gSession.dbGetEntities(sEntityType, Filter, New dbFields(sColumns), True)
            ' m_Devices is declared WithEvents, so later Added, Updated and Removed events from
            ' this Entities object reach the Devices_ handlers below.
            If m_Devices IsNot Nothing Then
                ' Add the entity items
                For Each xPacket As dbPacket In m_Devices
                    ' While m_NoRedraw is set, each RedrawItem call here returns at once; the
                    ' GroupAndSort after loading redraws everything a single time.
                    Devices_Added(xPacket.Id, xPacket)
                Next
            End If
        End If

        ' Attach the ring timer event
        RingTimer.AttachEvent(AddressOf RingTimer_Tick)
        ' Redrawing must be enabled before GroupAndSort, otherwise its Redraw call would exit and
        ' the items would keep no text or icon.
        m_NoRedraw = False
        GroupAndSort(m_Group, m_Sort)
        ResizeTileWidth()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Initialize")
        Resume Next
    End Sub
    ''' <summary>
    ''' Builds one ListViewItem whose Tag is the entity packet and gives it one blank subitem for
    ''' every column after the first. It redraws the item and adds it, then regroups and re-sorts
    ''' the whole list after each addition.
    ''' </summary>
    Private Sub Devices_Added(ByVal sEntityId As String, ByVal Entity As dbPacket) Handles m_Devices.Added
        On Error GoTo Overrun

        Dim j As Integer
        Dim itm As ListViewItem

        ' Events may arrive off the UI thread; BeginInvoke reposts the same call there and the
        ' original call returns without waiting.
        If InvokeRequired Then BeginInvoke(New Delegate_Devices_Added(AddressOf Devices_Added), sEntityId, Entity) : Exit Sub
        itm = New ListViewItem
        ' The current entity type is stored on the packet; the HISTORY action later picks a device
        ' or user filter from it.
        Entity("Type") = m_EntityType
        itm.Tag = Entity
        ' SubItems(0) already exists, so only columns 1 to Count-1 need entries before RedrawItem
        ' writes SubItems(j).
        For j = 1 To Columns.Count - 1
            itm.SubItems.Add("")
        Next
        RedrawItem(itm)
        Items.Add(itm)
        GroupAndSort(m_Group, m_Sort)
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Devices_Added")
        Resume Next
    End Sub

    ''' <summary>
    ''' Scans the items for the first packet whose Id matches and removes it. Leaving the loop right
    ''' after Remove keeps the loop from continuing over the changed collection. An unknown id
    ''' changes nothing.
    ''' </summary>
    Private Sub Devices_Removed(ByVal sEntityId As String) Handles m_Devices.Removed
        On Error GoTo Overrun

        Dim itm As ListViewItem

        If InvokeRequired Then BeginInvoke(New Delegate_Removed(AddressOf Devices_Removed), sEntityId) : Exit Sub
        For Each itm In Items
            If itm.Tag.id = sEntityId Then
                Items.Remove(itm)
                Exit For
            End If
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Devices_Removed")
        Resume Next
    End Sub

    ''' <summary>
    ''' Redraws a known item in place and re-sorts only when the change list names the group or sort
    ''' field. An id not yet in the list is added instead, which is how AddPeer inserts a peer.
    ''' </summary>
    Private Sub Devices_Updated(ByVal sEntityId As String, ByVal Entity As dbPacket, ByVal sChanges As String) Handles m_Devices.Updated
        On Error GoTo Overrun

        Dim itm As ListViewItem

        If InvokeRequired Then BeginInvoke(New Delegate_ListUpdated(AddressOf Devices_Updated), sEntityId, Entity, sChanges) : Exit Sub
        For Each itm In Items
            If itm.Tag.id = sEntityId Then
                RedrawItem(itm)
                ' In VB And binds tighter than Or, so this reads (group set and named in the
                ' changes) or (sort set and named). InStr matches substrings, so a STATE group
                ' also matches a change listed as USERSTATE.
                If Len(m_Group) > 0 And InStr(sChanges, m_Group) > 0 Or
                   Len(m_Sort) > 0 And InStr(sChanges, m_Sort) > 0 Then
                    GroupAndSort(m_Group, m_Sort)
                End If
                Exit Sub
            End If
        Next

        ' Not in the list yet, so add it
        Devices_Added(sEntityId, Entity)
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Devices_Updated")
        Resume Next
    End Sub

    ' Periodic timer for all items, to synchronize the ring or hold blink period between devices
    Private Sub RingTimer_Tick(ByVal Quarter As Integer)
        On Error GoTo Overrun

        Dim sState As String
        Dim itm As ListViewItem

        ' Ticks may come from another thread, so each tick is reposted to the UI thread before any
        ' item is touched.
        If InvokeRequired Then BeginInvoke(New Delegate_RingTimer_Tick(AddressOf RingTimer_Tick), Quarter) : Exit Sub
        For Each itm In Items
            If itm.Tag IsNot Nothing Then
                sState = ""
                sState = CStr(itm.Tag("State"))
                ' Quarter picks the blink phase. A RINGING item shows the ringing picture at
                ' quarter 0 and the UNKNOWN picture at quarter 2, and is left as it is at 1 and 3,
                ' so it is lit for half the cycle. A HELD item alternates every quarter. Because
                ' every item shares one timer, all items blink in step.
                If sState = "RINGING" Then
                    Select Case Quarter
                        Case 0
                            sState = "RINGING"
                            itm.ImageIndex = PictureIndex(DirectCast(itm.Tag, dbPacket), sState)
                        Case 1
                        Case 2
                            sState = "UNKNOWN"
                            itm.ImageIndex = PictureIndex(DirectCast(itm.Tag, dbPacket), sState)
                    End Select
                ElseIf sState = "HELD" Then
                    Select Case Quarter
                        Case 0, 2
                            sState = "HELD"
                            itm.ImageIndex = PictureIndex(DirectCast(itm.Tag, dbPacket), sState)
                        Case 1, 3
                            sState = "UNKNOWN"
                            itm.ImageIndex = PictureIndex(DirectCast(itm.Tag, dbPacket), sState)
                    End Select
                End If
                ' In operator mode the blink state is kept in AltState, which DrawItem uses for
                ' the first-line icon. A tile is repainted when AltState changes, or on every tick
                ' while a duration is shown, so the elapsed time keeps counting.
                If m_OperatorMode Then
                    If itm.Tag("AltState") <> sState Then
                        itm.Tag("AltState") = sState
                        Invalidate(itm.Bounds)
                    ElseIf Not (ShowDuration = 0) And itm.Tag.HasValue("LastChange") Then
                        Invalidate(itm.Bounds)
                    End If
                End If
            End If
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.RingTimer_Tick")
        Resume Next
    End Sub
    ''' <summary>
    ''' Groups are cleared first, so RedrawItem recreates only the groups that the current items
    ''' still use.
    ''' </summary>
    Public Sub Redraw()
        On Error GoTo Overrun

        Dim itm As ListViewItem

        If m_NoRedraw Then Exit Sub
        Groups.Clear()
        For Each itm In Items
            RedrawItem(itm)
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.Redraw")
        Resume Next
    End Sub
    ''' <summary>
    ''' Sets an item's group, image, text and subitem texts from its packet. The group is assigned
    ''' last, which moves the item under its header.
    ''' </summary>
    Private Sub RedrawItem(ByVal itm As ListViewItem)
        On Error GoTo Overrun

        Dim xp As dbPacket = DirectCast(itm.Tag, dbPacket)
        Dim oGroup As ListViewGroup = Nothing
        Dim sGroup As String = ""
        Dim sGroupKey As String
        Dim j As Integer
        Dim blnUcType As Boolean = False

        ' Redrawing is blocked while Initialize is loading the items
        If m_NoRedraw Then Exit Sub
        ' Determine the group for this item, if one was selected
        If Len(m_Group) > 0 Then
            ' Items with an empty value share the key "zzz". Only DEPARTMENT grouping gives that
            ' group a caption, "(No department)"; other empty groups get a blank header.
            sGroup = CStr(xp(m_Group))
            sGroupKey = sGroup
            If Len(sGroup) = 0 Then
                If UCase(m_Group) = "DEPARTMENT" Then sGroup = QT("(No department)", False, "", "")
                sGroupKey = "zzz"
            End If
            Select Case UCase(m_Group)
                Case "STATE", "USERSTATE", "AGENTSTATE", "DNDSTATE", "FORWARDSTATE", "MESSAGESTATE"
                    blnUcType = True
                Case "DIRECTIONSTATE"
                    blnUcType = True
                    Select Case sGroup
                        Case "N" : sGroup = "Internal"
                        Case "O" : sGroup = "Outbound"
                        Case "I" : sGroup = "Inbound"
                    End Select
            End Select
            ' The group is looked up by key and created only when ShowGroups is on; otherwise
            ' oGroup stays Nothing and the item is left ungrouped.
            oGroup = Groups(sGroupKey)
            If oGroup Is Nothing And ShowGroups Then
                If blnUcType Then
                    oGroup = New ListViewGroup(sGroupKey, QT(Proper(sGroup, False), False, "", ""))
                Else
                    oGroup = New ListViewGroup(sGroupKey, sGroup)
                End If
                Groups.Add(oGroup)
            End If
        End If

        ' Setup the text and image
        itm.ImageIndex = PictureIndex(DirectCast(itm.Tag, dbPacket))
        itm.Text = xp("ShortName", xp("CurrentTel")) & "  " & xp("Name")

        ' Redraw each subitem and remember the state change datetime
        If View <> View.LargeIcon Then
            ' The "@@@" default never equals a stored value, so the first redraw records
            ' LastChange. After that LastChange moves only when the picture field changes, e.g.
            ' ONHOOK to RINGING. This runs in every view except LargeIcon.
            If xp(m_PictureType) <> xp("LastState", "@@@") Then
                xp("LastState") = xp(m_PictureType)
                xp("LastChange") = Now
            End If
            For j = 1 To Me.Columns.Count - 1
                ' Each column's Tag holds the name of the packet field shown in that column.
                itm.SubItems(j).Text = CStr(xp(CStr(Columns(j).Tag)))
            Next
            ' In list views the first cell is reset to ShortName alone (falling back to
            ' CurrentTel), overwriting the "ShortName  Name" text set above.
            itm.SubItems(0).Text = CStr(xp("ShortName", xp("CurrentTel")))
        End If

        ' Set the group, which will move the item into place
        itm.Group = oGroup
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.RedrawItem")
        Resume Next
    End Sub

    ' Find, retrieve or create PictureIndex by loading a picture
    Friend Function PictureIndex(ByVal xItem As dbPacket, Optional ByVal sState As String = "") As Integer
        On Error GoTo Overrun

        Dim img16 As Bitmap = Nothing
        Dim img32 As Bitmap = Nothing
        Dim sKey As String
        Dim sImgKey As String

        ' If no state was specified, use the current picture value
        If Len(sState) = 0 Then sState = CStr(xItem(m_PictureType))
        ' Set the sKey as "PictureType:value"
        sKey = m_PictureType & ":" & IIf(Len(sState) = 0, "(blank)", sState)

        ' If it's already in the ImageList1, just return the index.
        If m_ImageList1.Images.ContainsKey(sKey) = True Then
            Return m_ImageList1.Images.IndexOfKey(sKey)
        End If

        ' Else load a custom file or get it from the image collection
        sImgKey = IIf(m_PictureType = "STATE", m_EntityType, m_PictureType)

        If CustomImages AndAlso Exist(sImgKey & "-" & sState & "16.png") Then
            img16 = Image.FromFile(sImgKey & "-" & sState & "16.png")
        End If
        If CustomImages AndAlso Exist(sImgKey & "-" & sState & "32.png") Then
            img32 = Image.FromFile(sImgKey & "-" & sState & "32.png")
        End If

        If img16 Is Nothing Then img16 = EntityPicture(sImgKey, sState, 0)
        If img32 Is Nothing Then img32 = EntityPicture(sImgKey, sState, 32)

        ' Fall back to a blank image
        If img16 Is Nothing Then img16 = My.Resources.Blank1
        ' When no large image is found, the small image is stored in the large list as well, at
        ' that list's size.
        If img32 Is Nothing Then img32 = img16

        ' Be sure to add the image to the keyed ImageList1 BEFORE using the return index
        m_ImageList1.Images.Add(sKey, img16)
        m_ImageList2.Images.Add(sKey, img32)
        Return m_ImageList1.Images.IndexOfKey(sKey)
        Exit Function

Overrun:
        DealError(Err.Description & " @ PresenceView.PictureIndex")
        Resume Next
    End Function

    ''' <summary>
    ''' Runs on Dispose, and Initialize also calls it to reset the view. It disposes the Entities
    ''' subscription and detaches the ring timer. An image list is replaced only if it is empty or
    ''' was created here before, so cached icons are dropped on each reinitialize.
    ''' </summary>
    Private Sub PresenceView_Disposed() Handles Me.Disposed
        On Error GoTo Overrun

        If m_Devices IsNot Nothing Then m_Devices.Dispose()
        m_Devices = Nothing
        ' Initialize attaches the ring timer again.
        RemoveHandler RingTimer.Tick, AddressOf RingTimer_Tick

        ' Recreate the image lists
        If m_ImageList1.Images.Count = 0 OrElse m_ImageList1.Tag & "" = "CUSTOM" Then
            m_ImageList1 = New ImageList
            m_ImageList1.Tag = "CUSTOM"
            m_ImageList1.ImageSize = New Size(16, 16)
            m_ImageList1.ColorDepth = ColorDepth.Depth32Bit
        End If
        If m_ImageList2.Images.Count = 0 OrElse m_ImageList2.Tag & "" = "CUSTOM" Then
            m_ImageList2 = New ImageList
            m_ImageList2.Tag = "CUSTOM"
            m_ImageList2.ImageSize = New Size(32, 32)
            m_ImageList2.ColorDepth = ColorDepth.Depth32Bit
        End If
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.PresenceView_Disposed")
        Resume Next
    End Sub

    ' Creates a new instance of the PresenceView control class
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Installs a comparer on the given column and sorts ascending.
    ''' </summary>
    Public Overloads Sub Sort(ByVal col As ColumnHeader)
        On Error GoTo Overrun

        ListViewItemSorter = New PresenceComparer(col)
        Sorting = Windows.Forms.SortOrder.Ascending
        Sort()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Sort")
        Resume Next
    End Sub
    ''' <summary>
    ''' Turns a field name into a column. It drops any "col" prefix and uppercases the name, and it
    ''' maps SHORTNAME and CURRENTTEL to TEL. It then sorts by the first column whose Tag matches
    ''' regardless of case. For example, "colShortName" sorts by the TEL column. If no column
    ''' matches, nothing is sorted.
    ''' </summary>
    Public Overloads Sub Sort(ByVal sColumn As String)
        On Error GoTo Overrun

        If UCase(Strings.Left(sColumn, 3)) = "COL" Then sColumn = Mid(sColumn, 4)
        sColumn = UCase(sColumn)
        If sColumn = "SHORTNAME" Then sColumn = "TEL"
        If sColumn = "CURRENTTEL" Then sColumn = "TEL"
        For Each Column As ColumnHeader In Columns
            If UCase(Column.Tag) = sColumn Then
                Sort(Column) : Exit Sub
            End If
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Sort")
        Resume Next
    End Sub

#Region "-- PresenceComparer class --"
    ''' <summary>
    ''' Orders items by the text of one subitem, using String.Compare, which is culture-aware and
    ''' case-sensitive. With no column it treats every pair as equal.
    ''' </summary>
    Private Class PresenceComparer
        Implements IComparer

        Private m_Col As ColumnHeader
        Public Sub New(ByVal col As ColumnHeader)
            On Error GoTo Overrun

            m_Col = col
            Exit Sub

Overrun:
            DealError(Err.Description & "  @  PresenceComparer.New")
            Resume Next
        End Sub
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                                Implements IComparer.Compare
            On Error GoTo Overrun

            Dim itm1 As ListViewItem = DirectCast(x, ListViewItem)
            Dim itm2 As ListViewItem = DirectCast(y, ListViewItem)

            If m_Col Is Nothing Then Return 0

            Return String.Compare(itm1.SubItems(m_Col.Index).Text, itm2.SubItems(m_Col.Index).Text)
            Exit Function

Overrun:
            DealError(Err.Description & "  @  PresenceComparer.Compare")
            Resume Next
        End Function
    End Class
#End Region

    ' Translate the text in the control, and set the right-to-left layout
    Public Sub Translate()
        ' The translator's single right-to-left flag drives both RightToLeft and the mirrored
        ' layout, and each header's current text is replaced by its translation.
        On Error GoTo Overrun

        Dim j As Integer

        RightToLeft = gTranslate.RightToLeft
        RightToLeftLayout = gTranslate.RightToLeft
        For j = 0 To Columns.Count - 1
            Columns.Item(j).Text = gTranslate.Translate(Columns.Item(j).Text)
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.Translate")
        Resume Next
    End Sub


    ' Set up the right-click action menu for the selected item
    Private Sub RedrawActions(ByVal sLocalState As String, ByVal xOther As dbPacket)
        ' Sets up the menu for the other party and for this device's own state. If the other party
        ' is ringing the menu offers Pickup, gated by policy; otherwise a ringing local device
        ' offers Deflect, a held or off-hook one offers Consult with Transfer enabled, and any
        ' other state offers MakeCall. The Tags set here are what tsAction_Click switches on.
        On Error GoTo Overrun

        Dim sOtherShort As String = CStr(xOther("ShortName"))
        Dim sOtherState As String = CStr(xOther("State"))

        ' Set defaults for when the other device's state is "RINGING"
        mnuMakeCall.Enabled = True
        ' Falls back to ShortName when the other party has no CurrentTel.
        m_ActionTel = CStr(xOther("CurrentTel", xOther("ShortName")))
        If sOtherState = "RINGING" Then
            mnuMakeCall.Text = FenviLor.Translate("Pickup", False, "", "")
            mnuMakeCall.Tag = "Pickup"
            mnuTransfer.Enabled = False
            If gSession IsNot Nothing Then mnuMakeCall.Enabled = gSession.HasPolicy("Pickup")
        Else
            If sLocalState = "RINGING" Then
                mnuMakeCall.Text = FenviLor.Translate("Deflect", False, "", "")
                mnuMakeCall.Tag = "Deflect"
                mnuTransfer.Enabled = False
            ElseIf sLocalState = "HELD" Or sLocalState = "OFFHOOK" Then
                mnuMakeCall.Text = FenviLor.Translate("Consult", False, "", "")
                mnuMakeCall.Tag = "Consult"
                mnuTransfer.Enabled = True
            Else
                mnuMakeCall.Text = FenviLor.Translate("Make call", False, "", "")
                mnuMakeCall.Tag = "MakeCall"
                mnuTransfer.Enabled = False
            End If
        End If
        mnuTransfer.Tag = "Transfer"
        mnuSendMsg.Tag = "SendMsg"
        If gSession IsNot Nothing Then
            ' The Control policy shows calling and transfer. Messaging and history also need
            ' ExtendedSupport and a logged-in user, and history additionally keeps the item's own
            ' Enabled state.
            mnuMakeCall.Visible = gSession.HasPolicy("Control")
            mnuTransfer.Visible = gSession.HasPolicy("Control")
            mnuSendMsg.Visible = gSession.HasPolicy("Messaging") And ExtendedSupport And gSession.User IsNot Nothing
            mnuHistory.Visible = mnuHistory.Enabled And gSession.HasPolicy("OtherHistory") And
                             ExtendedSupport And gSession.User IsNot Nothing
        End If
        mnuSendSms.Tag = "SendSms"
        mnuHistory.Tag = "History"
        ToolStripSeparator2.Visible = Not m_FirstParty

        ' Redraw the forward state
        tsForward.Tag = "FORWARD"
        tsDND.Tag = "DND"
        ' Availability sets the user's state and absence text on the server (USER rows only).
        tsProfile.Tag = "PROFILE"
        tsProfile.Visible = Not m_FirstParty And UCase(m_EntityType) = "USER"
        ' An active forward (non-empty and not OFF) takes precedence over DND, and the cancel item
        ' then cancels the forward. Only when neither is active are Forward and DND offered. In
        ' first-party mode all of these stay hidden.
        If Len(xOther("ForwardState")) > 0 And UCase(xOther("ForwardState")) <> "OFF" Then
            tsForward.Visible = False
            tsDND.Visible = False
            tsForwardCancel.Visible = Not m_FirstParty
            tsForwardCancel.Text = QT("&Cancel Forward", True, "", "")
            tsForwardCancel.Tag = "FORWARDCANCEL"
        Else
            If IsTrue(xOther("DNDState", "OFF")) Then
                tsForward.Visible = False
                tsDND.Visible = False
                tsForwardCancel.Visible = Not m_FirstParty
                tsForwardCancel.Text = QT("&Cancel Do Not Disturb", True, "", "")
                tsForwardCancel.Tag = "DNDCANCEL"
            Else
                tsForward.Visible = Not m_FirstParty
                tsDND.Visible = Not m_FirstParty
                tsForwardCancel.Visible = False
            End If
        End If
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.RedrawActions")
        Resume Next
    End Sub
    ''' <summary>
    ''' Runs the action chosen from the context menu, selected by the sender's Tag from
    ''' RedrawActions. It works on the packet stored in mnuContext.Tag. Call actions go to the
    ''' telephony interface, HISTORY and message actions raise DoAction, and profile, DND and
    ''' forward actions write to the session.
    ''' </summary>
    Private Sub tsAction_Click(ByVal sender As Object, ByVal e As EventArgs) _
                               Handles mnuMakeCall.Click, mnuTransfer.Click,
          mnuSendMsg.Click, mnuSendSms.Click, tsDND.Click, tsForward.Click, tsForwardCancel.Click,
          mnuHistory.Click, tsProfile.Click
        On Error GoTo Overrun

        Dim sTel As String
        Dim xCommand As New dbPacket
        Dim xOther As dbPacket = DirectCast(mnuContext.Tag, dbPacket) ' The other person's item

        If xOther Is Nothing Then Exit Sub
        If m_DeviceT Is Nothing Then Exit Sub
        ' The number RedrawActions chose: CurrentTel, or ShortName when there is none.
        sTel = m_ActionTel
        ' Tags are uppercased, so "MakeCall" matches "MAKECALL".
        Select Case UCase(sender.tag)
            Case "MAKECALL" : m_DeviceT.MakeCall(sTel)
            Case "PICKUP" : m_DeviceT.Pickup(sTel)
            Case "DEFLECT" : m_DeviceT.Deflect("*", sTel)
            Case "CONSULT" : m_DeviceT.SetupTransfer("*", sTel)
            Case "TRANSFER" : m_DeviceT.TransferBlind("*", sTel)
            Case "HISTORY"
                Dim sId As String = CStr(xOther("Id"))

                Select Case UCase(xOther("Type"))
                    Case "DEVICE" : xOther("Filter\DeviceId") = sId
                    Case "USER" : xOther("Filter\UserId") = sId
                    ' Takes the text after the first "User:" in the Id, e.g. "x/User:42" gives
                    ' "42". Appending "User:" makes InStr always find a match, so an Id without it
                    ' yields an empty filter.
                    Case "DEVUC.USER" : xOther("Filter\UserId") = Mid(sId, InStr(sId & "User:", "User:", CompareMethod.Text) + 5)
                    Case "DEVUC.DEVICE" : xOther("Filter\DeviceId") = Mid(sId, InStr(sId & "Device:", "Device:", CompareMethod.Text) + 7)
                    Case Else : Exit Sub
                End Select
                RaiseEvent DoAction("OtherHistory(,Name=" & xOther("Name") & ")", xOther)
            Case "SENDMSG"                  ' Asks the client application to send a message
                If xOther Is Nothing Then Exit Sub
                ' An offline user who has a CurrentTel is messaged at that number; otherwise the
                ' message goes to ShortName.
                If UCase(xOther("State")) = "OFFLINE" And Len(xOther("CurrentTel")) > 0 Then
                    RaiseEvent DoAction("Message(,Destination=" & xOther("CurrentTel") & ")", xOther)
                Else
                    RaiseEvent DoAction("Message(,Destination=" & xOther("ShortName") & ")", xOther)
                End If
            Case "SENDSMS"                  ' Requests a message in the client application
                If xOther Is Nothing Then Exit Sub
                RaiseEvent DoAction("Message(,Destination=" & xOther("Mobile") & ")", Nothing)
            Case "PROFILE"
                ' The profile form is held in an Object, so AttemptConfigure is bound at run time.
                ' Only a successful result writes UserState and AbsenceText to the user's record.
                Dim frmProfile As Object = New FenviLor.frmProfile
                Dim xReturn As dbResult = DirectCast(frmProfile.AttemptConfigure(xOther), dbResult)
                If xReturn.Success Then
                    xCommand("UserState") = xReturn("UserState")
                    xCommand("AbsenceText") = xReturn("AbsenceText")
                    gSession.dbSet("USER", New dbFilter("Id", xOther("Id")), xCommand)
                End If
            Case "DND"
                ' DND on, forward cancel and DND cancel all send the same Id, Feature and State
                ' packet through the DEVICE "Feature" command.
                xCommand("Id") = xOther("Id")
                xCommand("Feature") = "DND"
                xCommand("State") = "ON"
                gSession.dbCommand("DEVICE", "Feature", xCommand)
            Case "FORWARDCANCEL"
                xCommand("Id") = xOther("Id")
                xCommand("Feature") = "FORWARD"
                xCommand("State") = "OFF"
                gSession.dbCommand("DEVICE", "Feature", xCommand)
            Case "DNDCANCEL"
                xCommand("Id") = xOther("Id")
                xCommand("Feature") = "DND"
                xCommand("State") = "OFF"
                gSession.dbCommand("DEVICE", "Feature", xCommand)
        End Select
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.tsAction_Click")
        Resume Next
    End Sub

#Region "-- ListView overrides --"
    ''' <summary>
    ''' Paints one operator tile. It draws the background, then the first line (state icon, bold
    ''' ShortName, and Name once the tile is at least 80 wide), then the second line (status icon
    ''' and text). It adds a mail icon when a message is waiting and the elapsed time since the last
    ''' change.
    ''' </summary>
    Private Sub PresenceView_DrawItem(ByVal sender As Object, ByVal e As DrawListViewItemEventArgs) _
                Handles Me.DrawItem
        On Error GoTo Overrun

        Dim BackBrush As Brush = New SolidBrush(BackColor)
        Dim ForeBrush As Brush = New SolidBrush(ForeColor)
        Dim shBrush As Brush = Brushes.DarkGray
        Dim img1, img2 As Image
        Dim rct As Rectangle
        Dim iLeft, iTop, iIconOffset, cx As Integer
        Dim sProfile As String = ""
        img2 = My.Resources.Blank1

        ' Items with no packet fall back to default drawing.
        If e.Item Is Nothing Or e.Item.Tag Is Nothing Then
            e.DrawDefault = True : Exit Sub
        ElseIf e.Item.Selected Then
            BackBrush.Dispose() : ForeBrush.Dispose()
            BackBrush = New SolidBrush(SystemColors.Highlight)
            ForeBrush = New SolidBrush(SystemColors.HighlightText)
            shBrush = Brushes.LightGray
            e.Graphics.FillRectangle(BackBrush, e.Bounds)
        Else
            BackBrush.Dispose()
            ' For unselected tiles the tile background comes from the PresenceOps image, and
            ' BackBrush becomes a pale fill used later behind the duration text.
            BackBrush = New SolidBrush(Color.FromArgb(&HFFEDF2F9))
            ' Each read of a resource makes a new bitmap; img1 holds it until it is drawn.
            img1 = My.Resources.PresenceOps
            e.Graphics.DrawImage(img1, e.Bounds)
            img1.Dispose()
            e.Graphics.DrawRectangle(Pens.LightBlue, e.Bounds)
        End If

        ' Calculate the new settings
        Dim xPacket As dbPacket = DirectCast(e.Item.Tag, dbPacket)
        Dim sState As String = CStr(xPacket("State"))
        If Len(sState) = 0 Then sState = "OFFLINE"
        ' AltState, written by the ring timer, overrides State so the blink phase reaches the
        ' tile; an empty State is treated as OFFLINE.
        img1 = EntityPicture(m_EntityType, CStr(xPacket("AltState", sState)), 0)
        iLeft = e.Item.Bounds.X
        iTop = e.Item.Bounds.Y
        ' Update the NameOffset to allow space to draw the Name
        cx = CInt(e.Graphics.MeasureString(CStr(xPacket("ShortName")), m_Font1,
                                           e.Item.Bounds.Width - iLeft - 20).Width + 5)
        ' m_NameOffset only grows, so the Name column on every tile lines up after the widest
        ' ShortName drawn so far.
        If cx > m_NameOffset Then m_NameOffset = cx
        ' In FitText mode the tile width becomes the Name width + m_NameOffset + 49, e.g. 120 + 40
        ' + 49 = 209. That exceeds the 140 start width, so the tile grows; it never shrinks here.
        If SizeMode = TileSizeMode.FitText Then
            ' Automatically resize each tile's width to fit the current item
            cx = CInt(e.Graphics.MeasureString(CStr(xPacket("Name")), m_Font1, 1000).Width +
                      m_NameOffset + 49)
            If cx > TileSize.Width Then TileSize = New Size(cx, TileSize.Height)
        End If
        ' The second-line icon and text use the first match in this order: direction, then an
        ' active forward, then DND, then the user profile. One of them always replaces the blank
        ' picture, which is disposed first.
        img2.Dispose()
        If Len(xPacket("DirectionState")) > 0 Then
            img2 = EntityPicture("Direction", CStr(xPacket("DirectionState")), 0)
            sProfile = CStr(xPacket("ContactState"))
        ElseIf Len(xPacket("ForwardState")) > 0 And UCase(xPacket("ForwardState")) <> "OFF" Then
            img2 = EntityPicture("Forward", CStr(xPacket("ForwardState")), 0)
            sProfile = QT("Forward", False, "", "") & ": " & QT(CStr(xPacket("ForwardState")), False, "", "")
        ElseIf IsTrue(xPacket("DndState")) Then
            img2 = EntityPicture("Dnd", CStr(xPacket("DndState")), 0)
            sProfile = CStr(xPacket("AbsenceText"))
        Else
            img2 = EntityPicture("Profile", CStr(xPacket("UserState")), 0)
            sProfile = CStr(xPacket("AbsenceText"))
        End If

        ' Draw the first-line information
        iIconOffset = CInt(Math.Max((FontHeight - 16) / 2, 0))
        ' The icon offset centres a 16-pixel icon on the text line: a FontHeight of 20 gives
        ' (20-16)/2 = 2, and any FontHeight up to 16 gives 0.
        e.Graphics.DrawImage(img1, iLeft + 1, iTop + iIconOffset + 1, img1.Width, img1.Height)
        e.Graphics.DrawString(CStr(xPacket("ShortName")), m_Font1, ForeBrush,
                              New Rectangle(iLeft + 21, iTop + 3, TileSize.Width - 23, m_SecondOffset - 5))
        If TileSize.Width >= 80 Then
            e.Graphics.DrawString(CStr(xPacket("Name")), m_Font1, ForeBrush,
                                  New Rectangle(iLeft + 21 + m_NameOffset, iTop + 3,
                                                TileSize.Width - 23 - m_NameOffset, m_SecondOffset - 5))
        End If

        ' Draw the second-line information
        e.Graphics.DrawString(sProfile, m_Font2, ForeBrush,
                              New Rectangle(iLeft + 22, iTop + m_SecondOffset, TileSize.Width - 30, TileSize.Height - m_SecondOffset - 5))
        e.Graphics.DrawImage(img2, iLeft + 4, iTop + m_SecondOffset + iIconOffset, 16, 16)
        ' MailOn is drawn 18 pixels in from the tile's right edge when MessageState is true.
        If IsTrue(xPacket("MessageState")) Then
            img1 = My.Resources.MailOn
            e.Graphics.DrawImage(img1, e.Item.Bounds.Right - 18, iTop + iIconOffset + 1, 16, 16)
            img1.Dispose()
        End If

        ' Draw the duration if available
        If ShowDuration > 0 And xPacket.HasValue("LastChange") Then
            ' Idle states (ONHOOK, ONLINE, OFFLINE, UNKNOWN or empty) drop LastChange, so no timer
            ' shows and the ring timer stops repainting the tile for it.
            sProfile = ""
            If sState = "ONHOOK" Or sState = "ONLINE" Or sState = "OFFLINE" Or sState = "UNKNOWN" Or
               Len(sState) = 0 Then
                xPacket.Remove("LastChange")
            ElseIf ShowDuration = 2 Then
                ' Whole seconds since LastChange become m:ss; 125 seconds gives Int(125/60) = 2
                ' and "00"&5 trimmed to "05", so "2:05".
                cx = CInt(DateDiff(DateInterval.Second, CDate(xPacket("LastChange", Now)), Now))
                sProfile = Int(cx / 60) & ":" & Strings.Right("00" & Int(cx Mod 60), 2)
            End If
            If Len(sProfile) > 0 Then
                cx = CInt(e.Graphics.MeasureString(sProfile, m_Font2, 1000).Width + 2)
                rct = New Rectangle(iLeft + TileSize.Width - cx - 6, iTop + m_SecondOffset, cx, TileSize.Height - m_SecondOffset - 5)
                ' The rectangle is filled first so the duration hides any second-line text beneath
                ' it.
                e.Graphics.FillRectangle(BackBrush, rct)
                e.Graphics.DrawString(sProfile, m_Font2, ForeBrush, rct)
            End If
        End If

        ' shBrush is a stock brush and is not disposed.
        BackBrush.Dispose() : ForeBrush.Dispose()
        img1.Dispose() : img2.Dispose()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.DrawItem")
        Resume Next
    End Sub
    ''' <summary>
    ''' Rebuilds both fonts and the tile metrics from the new font. A FontHeight of 15 gives
    ''' TileHeight (15+2)*2+2 = 36 and m_SecondOffset 19. It then resets the name offset and width
    ''' and fits the tiles again.
    ''' </summary>
    Private Sub PresenceView_FontChanged(ByVal sender As Object, ByVal e As EventArgs) _
                Handles Me.FontChanged
        On Error GoTo Overrun

        m_Font1 = New Font(Font, FontStyle.Bold)
        m_Font2 = New Font(Font.FontFamily, Font.Size - 1)
        TileHeight = (FontHeight + 2) * 2 + 2
        m_SecondOffset = FontHeight + 4
        m_NameOffset = 25       ' Reset the name offset and the width
        TileSize = New Size(InitialWidth, TileSize.Height)
        ResizeTileWidth()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.MouseUp")
        Resume Next
    End Sub
    ''' <summary>
    ''' A right click with ShowActions on and an item selected stores that item's packet on the menu
    ''' and builds the actions from this device's own state. The menu then opens at the pointer,
    ''' raised 14 pixels.
    ''' </summary>
    Private Sub PresenceView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
                Handles Me.MouseUp
        On Error GoTo Overrun

        Dim sLocalState As String
        Dim rct As Rectangle

        If m_Device Is Nothing Then Exit Sub
        If ShowActions And e.Button = Windows.Forms.MouseButtons.Right Then
            If SelectedItems.Count = 0 Then Exit Sub
            mnuContext.Tag = SelectedItems(0).Tag
            rct = GetItemRect(SelectedItems(0).Index)
            sLocalState = m_Device.State
            RedrawActions(sLocalState, DirectCast(SelectedItems(0).Tag, dbPacket))
            mnuContext.Show(Me, New Point(e.X, e.Y - 14), ToolStripDropDownDirection.Right)
        End If
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.MouseUp")
        Resume Next
    End Sub
    ''' <summary>
    ''' Fits the tiles to the new size. ResizeTileWidth's own guard stops the Width nudge it makes
    ''' from recursing.
    ''' </summary>
    Private Sub PresenceView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo Overrun

        ResizeTileWidth()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.PresenceView_Resize")
        Resume Next
    End Sub
    Private Sub PresenceView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles Me.SelectedIndexChanged
        On Error GoTo Overrun

        ' Keeps the menu Tag on the selected packet. With no selection it becomes Nothing, which
        ' makes the actions and the forward entry exit early.
        If SelectedItems.Count Then
            mnuContext.Tag = SelectedItems.Item(0).Tag
        Else
            mnuContext.Tag = Nothing
        End If
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.SelectedIndexChanged")
        Resume Next
    End Sub
#End Region

    ''' <summary>
    ''' A READY device event queues a full reload; NOTREADY is accepted but does nothing.
    ''' </summary>
    Private Sub m_Device_DeviceEvent(ByVal Packet As dbPacket) Handles m_Device.DeviceEvent
        On Error GoTo Overrun

        Select Case UCase(Packet("Event"))
            Case "READY"
                Reinitialize()
            Case "NOTREADY"
        End Select
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.m_Device_DeviceEvent")
        Resume Next
    End Sub
    ''' <summary>
    ''' Clears the placeholder and its grey italic style when the forward box is entered.
    ''' </summary>
    Private Sub tsForwardDest_Enter(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles tsForwardDest.Enter, tsForwardDest.GotFocus
        On Error GoTo Overrun

        tsForwardDest.Text = ""
        tsForwardDest.Font = New Font(tsForwardDest.Font, FontStyle.Regular)
        tsForwardDest.ForeColor = Color.Black
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.tsForwardDest_Enter")
        Resume Next
    End Sub
    Private Sub tsForwardDest_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
                Handles tsForwardDest.KeyPress
        On Error GoTo Overrun

        ' Both Enter and Escape call the LostFocus handler directly; it sends any non-empty text
        ' as the forward destination and then hides the menu.
        If e.KeyChar = vbCr Or e.KeyChar = ChrW(Keys.Escape) Then tsForwardDest_LostFocus(Nothing, Nothing)
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.tsForwardDest_KeyPress")
        Resume Next
    End Sub
    ''' <summary>
    ''' Text equal to the placeholder means nothing was typed. Otherwise the trimmed text is sent as
    ''' the FORWARD state for the selected item's Id, and the placeholder is restored.
    ''' </summary>
    Private Sub tsForwardDest_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
                Handles tsForwardDest.LostFocus
        On Error GoTo Overrun

        Dim xCommand As dbPacket

        If tsForwardDest.Text = QT("(Enter destination)", False, "", "") Then Exit Sub
        tsForwardDest.Text = Trim(tsForwardDest.Text)
        If Len(tsForwardDest.Text) > 0 Then
            xCommand = New dbPacket
            Dim xOther As dbPacket = DirectCast(mnuContext.Tag, dbPacket)
            If xOther Is Nothing Then Exit Sub
            xCommand("Id") = xOther("Id")
            xCommand("Feature") = "FORWARD"
            xCommand("State") = tsForwardDest.Text
            gSession.dbCommand("DEVICE", "Feature", xCommand)
        End If
        tsForwardDest.Text = QT("(Enter destination)", False, "", "")
        tsForwardDest.Font = New Font(tsForwardDest.Font, FontStyle.Italic)
        tsForwardDest.ForeColor = Color.Gray
        mnuContext.Hide()
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.tsForward_LostFocus")
        Resume Next
    End Sub

    ''' <summary>
    ''' Delegates used with Invoke and BeginInvoke to repost calls onto the control's UI thread.
    ''' </summary>
    Public Delegate Sub Delegate_AddPeer(ByVal sId As String)
    Private Delegate Sub Delegate_Devices_Added(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket)
    Private Delegate Sub Delegate_RingTimer_Tick(ByVal Quarter As Integer)
    Public Delegate Sub InitializeDev_Delegate(ByVal _Device As IDevice,
                        ByVal sEntityType As String, ByVal Filter As dbFilter, ByVal sPictureType As String)

    ''' <summary>
    ''' FitAll spreads all items across the visible width, FitText grows tiles to the widest Name,
    ''' and Manual aims for about TileWidth pixels per column.
    ''' </summary>
    Public Enum TileSizeMode
        FitText
        FitAll
        Manual
    End Enum

    ''' <summary>
    ''' The index argument is ignored. Setting the value refits the tiles when AutoWidth is on or
    ''' the mode is FitAll.
    ''' </summary>
    Default Public Property TileWidth(ByVal iWidth As Integer) As Object
        Get
            Return m_TileWidth
        End Get
        Set(ByVal Value As Object)
            m_TileWidth = Value
            If AutoWidth Or SizeMode = TileSizeMode.FitAll Then ResizeTileWidth()
        End Set
    End Property
    Public Sub ResizeTileWidth()
        On Error GoTo Overrun

        ' The static flag blocks re-entry: setting TileSize and nudging Width can raise Resize,
        ' which calls this routine again.
        Static RentrantFlag As Boolean

        Dim dbl As Double

        ' Restrict the use of this routine within the same control
        If RentrantFlag Then Exit Sub
        RentrantFlag = True

        ' Calculate the Width
        If SizeMode = TileSizeMode.FitAll Then
            If Items.Count = 0 Then
                dbl = TileSize.Width
            Else
                ' Set the width to show that number of tiles
                dbl = Int(Items.Count / Int(ClientSize.Height / TileHeight) + 0.8)
                dbl = Int((ClientSize.Width - 0) / dbl)
                dbl = Math.Max(16, dbl)
            End If
        ElseIf SizeMode = TileSizeMode.FitText Then
            dbl = TileSize.Width
            dbl = Math.Max(dbl, InitialWidth)
        Else
            ' Set the width to about the requested tile width per column
            dbl = Int(ClientSize.Width / m_TileWidth + 0.5)
            dbl = Int((ClientSize.Width - 0) / dbl)
            dbl = Math.Max(dbl, InitialWidth)
        End If

        ' Set the TileSize.Width to adjust the View
        If dbl <> TileSize.Width Or TileHeight <> TileSize.Height Then
            TileSize = New Size(CInt(dbl), TileHeight)
            ' Shrinking and restoring Width by one pixel makes the ListView lay out again with the
            ' new tile size.
            Width = Width - 1
            Width = Width + 1
        End If
        RentrantFlag = False
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.ResizeTileWidth")
        Resume Next
    End Sub

    Public Sub AddPeers(ByVal sPeerIds As String)
        On Error GoTo Overrun

        Dim sIds() As Object
        Dim sId As String

        ' Invoke, unlike BeginInvoke, waits, so the peers are listed when AddPeers returns. An
        ' empty string adds nothing.
        If InvokeRequired Then Invoke(New Delegate_AddPeer(AddressOf AddPeers), sPeerIds) : Exit Sub
        If Len(sPeerIds) = 0 Then Exit Sub
        sIds = sPeerIds.Split(","c)
        For Each sId In sIds
            AddPeer(sId)
        Next
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.AddPeers")
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds a single peer by id. It skips ids already recorded, loads the Peer record, and leaves
    ''' out peers whose record has Hide set. It then inserts the row through Peer_Updated with "*"
    ''' as the change list and subscribes to the peer's later updates and removal.
    ''' </summary>
    Public Sub AddPeer(ByVal sId As String)
        On Error GoTo Overrun

        Dim _Peer As Peer

        If InvokeRequired Then Invoke(New Delegate_AddPeer(AddressOf AddPeer), sId) : Exit Sub
        ' Exit if it already exists
        If InStr("," & m_CustomIds, "," & sId & ",") > 0 Then Exit Sub
        ' Example: with m_CustomIds "101,102,", a search for ",102," inside ",101,102," finds it
        ' and returns early. The id is recorded before the Hide check, so a hidden peer is not
        ' fetched again either.
        m_CustomIds = m_CustomIds & sId & ","

        If Len(sId) = 0 Then Exit Sub
        _Peer = New Peer(m_Device, sId, True)
        ' Exit without adding the peer if the Peer data record is hidden
        If IsTrue(_Peer("Hide")) Then Exit Sub
        Peer_Updated(sId, _Peer, "*")
        AddHandler _Peer.Updated, AddressOf Peer_Updated
        AddHandler _Peer.Removed, AddressOf Peer_Removed
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.AddPeer")
        Resume Next
    End Sub
    ''' <summary>
    ''' Only a valid Peer is added, by its Id, through the string overload.
    ''' </summary>
    Public Sub AddPeer(ByVal _Peer As Peer)
        On Error GoTo Overrun

        If _Peer.Valid Then AddPeer(_Peer.Id)
        Exit Sub

Overrun:
        DealError(Err.Description & "  @  PresenceView.AddPeer2")
        Resume Next
    End Sub
    ''' <summary>
    ''' Peer removals reuse the entity handler, so peer rows and query rows leave the list the same
    ''' way.
    ''' </summary>
    Private Sub Peer_Removed(ByVal sEntityId As String)
        On Error GoTo Overrun

        Devices_Removed(sEntityId)
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.Peer_Removed")
        Resume Next
    End Sub
    ''' <summary>
    ''' Peer updates reuse Devices_Updated, which redraws a listed peer or adds one not yet shown.
    ''' </summary>
    Private Sub Peer_Updated(ByVal sEntityId As String, ByVal Packet As dbPacket, ByVal sChanges As String)
        On Error GoTo Overrun

        Devices_Updated(sEntityId, Packet, sChanges)
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.Peer_Updated")
        Resume Next
    End Sub

    ''' <summary>
    ''' Normalises both names (uppercase, no "col" prefix), sorts by the sort column and then by the
    ''' group column, and redraws. For example, ("colDepartment", "colShortName") sorts by TEL, then
    ''' by DEPARTMENT. When both name the same column, TEL is used as the sort column.
    ''' </summary>
    Public Sub GroupAndSort(ByVal sGroupBy As String, ByVal sSortBy As String)
        On Error GoTo Overrun

        m_Group = UCase(sGroupBy)
        m_Sort = UCase(sSortBy)

        ' Remove any COL prefix from the column names
        If UCase(Strings.Left(m_Sort, 3)) = "COL" Then m_Sort = Mid(m_Sort, 4)
        ' The prefix test runs on already uppercased text, so "col", "Col" and "COL" are all
        ' removed.
        If UCase(Strings.Left(m_Group, 3)) = "COL" Then m_Group = Mid(m_Group, 4)

        ' Don't sort by the grouping column
        If m_Group = m_Sort Then m_Sort = "TEL"

        ' Sort by the sort column, then by the group column
        Sort(m_Sort)
        ' The group column is sorted last, after the sort column.
        If Len(m_Group) > 0 Then Sort(m_Group)

        Redraw()
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.GroupAndSort")
        Resume Next
    End Sub
    ''' <summary>
    ''' Owner drawing and double buffering are on only for Tile view in operator mode; other views
    ''' use default drawing.
    ''' </summary>
    Public Sub ChangeView(ByVal iView As View)
        On Error GoTo Overrun

        View = iView

        OwnerDraw = iView = View.Tile And m_OperatorMode
        DoubleBuffered = OwnerDraw
        Redraw()
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.ChangeView")
        Resume Next
    End Sub
    Public Sub ChangePicture(ByVal sPictureType As String)
        On Error GoTo Overrun

        m_PictureType = sPictureType
        ' The name is compared as given, so only the uppercase words OPERATOR or ALL switch
        ' operator mode on here, and m_PictureType keeps the value passed in.
        m_OperatorMode = (m_PictureType = "OPERATOR" Or m_PictureType = "ALL")
        OwnerDraw = m_OperatorMode
        Redraw()
        Exit Sub

Overrun:
        DealError(Err.Description & " @ PresenceView.ChangePicture")
        Resume Next
    End Sub

End Class
