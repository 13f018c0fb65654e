''' <summary>
''' Shows the presence of one telephony entity (a device, a user or a peer) as a row of names, a
''' state picture with direction and user-state overlays, and a second line of text chosen by Style.
''' One of the two Initialize overloads binds the entity, either fetched through gSession or built
''' as a Peer, and also hooks the shared ring timer. After that, Updated events from m_Device or
''' m_Peer are moved onto the UI thread and end in Redraw, which is also what Style, Alignment and
''' Redraw(Packet) call after changing state. The last drawn state is cached in m_State and is read
''' both by Redraw, to skip needless picture changes, and by RingTimer_Tick, to blink ringing or
''' held calls. A right click builds a context menu from the entity's actions, and choosing an item
''' raises DoAction. Every method reports errors through Common.DealError and then uses Resume Next,
''' so execution goes on with the statement after the one that failed.
''' </summary>
Public Class Presence

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Raised only from the context menu, with the chosen item's action string and Nothing for the
    ''' values.
    ''' </summary>
    Public Event DoAction(ByVal sAction As String, ByVal xValues As UCClient.dbPacket)

    ''' <summary>
    ''' Set to the type passed to the first Initialize exactly as the caller wrote it, or to "PEER"
    ''' by the second. Redraw uses it as the fallback type, and the picture calls use it as their
    ''' key.
    ''' </summary>
    Public EntityType As String = ""
    Private m_Style As PresenceStyles = PresenceStyles.SingleLine
    Private m_Alignment As Alignments = Alignments.LeftAligned
    ''' <summary>
    ''' These cached values start as "" so that the first Redraw with an entity always finds them
    ''' different and loads the pictures; State defaults to "UNKNOWN" there, which is never "".
    ''' </summary>
    Private m_State As Object = ""
    Private m_UserState As Object = ""
    Private m_Message As Object = ""
    Private m_Direction As Object = ""
    ''' <summary>
    ''' The colour in use before the hover highlight, restored on MouseLeave.
    ''' </summary>
    Private m_BackColor As Color = Color.Transparent
    ''' <summary>
    ''' Both are public and WithEvents, so anything assigned here feeds Device_Updated. When both
    ''' are set, Entity and Redraw use the peer.
    ''' </summary>
    Public WithEvents m_Device As UCClient.Entity
    Public WithEvents m_Peer As UCClient.Peer
    ''' <summary>
    ''' Disposed and rebuilt on every right click, so at most one menu is alive at a time.
    ''' </summary>
    Private WithEvents m_Menu As ContextMenuStrip

    Friend Property Style() As PresenceStyles
        '---------------------------------------------------------------------------
        Get
            '---------------------------------------------------------------------------
            Return m_Style
        End Get
        Set(ByVal Value As PresenceStyles)
            ' SingleLine is the only style that uses a 24-pixel row with txtState visible; every
            ' other style uses 44 pixels and hides txtState in favour of the second line.
            m_Style = Value
            If m_Style = PresenceStyles.SingleLine Then
                Me.Height = 24
                Me.txtState.Visible = True
            Else
                Me.Height = 44
                Me.txtState.Visible = False
            End If
            Redraw()
        End Set
    End Property

    Friend Property Alignment() As Alignments
        '---------------------------------------------------------------------------
        Get
            '---------------------------------------------------------------------------
            Return m_Alignment
        End Get
        Set(ByVal Value As Alignments)
            m_Alignment = Value
            Redraw()
        End Set
    End Property

    ''' <summary>
    ''' True as soon as either the device or the peer is set, even if the device fetch returned an
    ''' empty record.
    ''' </summary>
    ReadOnly Property Valid() As Boolean
        '---------------------------------------------------------------------------
        Get
            '---------------------------------------------------------------------------
            Return Not (m_Device Is Nothing) Or Not (m_Peer Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Returns the state cached by the last Redraw that had an entity, not a fresh read; it stays
    ''' "" until such a Redraw runs.
    ''' </summary>
    ReadOnly Property State() As String
        '---------------------------------------------------------------------------
        Get
            '---------------------------------------------------------------------------
            Return m_State
        End Get
    End Property

    ''' <summary>
    ''' The peer wins whenever it is set; otherwise the device is returned, which may be Nothing.
    ''' </summary>
    ReadOnly Property Entity() As UCClient.dbPacket
        '---------------------------------------------------------------------------
        Get
            '---------------------------------------------------------------------------
            Return If(m_Peer, CType(m_Device, UCClient.dbPacket))
        End Get
    End Property

    Private Sub Status_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Status_Load")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Public Function Initialize(ByVal sEntityType As String, ByVal _Filter As UCClient.dbFilter) As Boolean
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        Dim sIncludeFields As String = ""

        ' Cleared before any check, so a rejected type, a missing filter or a missing session
        ' leaves the control with no device and Redraw will then show "Unknown".
        m_Device = Nothing
        EntityType = sEntityType

        ' The type match ignores case. DEVICE and USER ask for the same fields, and those fields
        ' are the ones Redraw and Redraw(Packet) read.
        Select Case UCase(sEntityType)
            Case "DEVICE"
                sIncludeFields = "Id,ShortName,Name,State,DirectionState,ContactState,UserState,AbsenceText"
            Case "USER"
                sIncludeFields = "Id,ShortName,Name,State,DirectionState,ContactState,UserState,AbsenceText"
            Case Else
                'OK.. wrong entity type
                Return False
        End Select

        '--If is nothing, then nothing.
        If _Filter Is Nothing Then Return False

        ' Returns False without an exception when no session exists yet.
        If gSession Is Nothing Then Return False

        ' If this call fails, Resume Next carries on with m_Device still Nothing, so the function
        ' still returns True and the row shows "Unknown".
        m_Device = gSession.dbGetEntity(sEntityType, _Filter, New UCClient.dbFields(sIncludeFields), True)
        Redraw()
        ' The timer tick is what lets a ringing or held state blink; without it the picture stays
        ' steady.
        RingTimer.AttachEvent(AddressOf RingTimer_Tick)
        Return True
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Initialize")
        Resume Next
        '---------------------------------------------------------------------------
    End Function

    Public Function Initialize(ByVal sPeerId As String) As Boolean
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        m_Peer = New UCClient.Peer(sPeerId, True)
        ' Fixes the type key to "PEER" for the picture lookups and for the action query on right
        ' click.
        EntityType = "PEER"
        Redraw()
        RingTimer.AttachEvent(AddressOf RingTimer_Tick)
        Return True
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Initialize2")
        Resume Next
        '---------------------------------------------------------------------------
    End Function

    Private Sub Device_Removed(ByVal sEntityId As String) Handles m_Device.Removed, m_Peer.Removed
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Device_Removed")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Private Sub Device_Updated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String) Handles m_Device.Updated, m_Peer.Updated
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        '--Invoked because this is called by a different thread.
        '--Must invoke, otherwise crash.
        If Me.InvokeRequired Then
            ' Re-enters this same handler on the UI thread with the same arguments and returns at
            ' once. Redraw then reads the stored entity, not Packet.
            BeginInvoke(New Delegate_ItemUpdated(AddressOf Device_Updated), sEntityId, Packet, sChanges)
            Exit Sub
        End If

        Redraw()
        Exit Sub

        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Device_Updated")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Public Sub Redraw()
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        Dim sEntityType As String
        Dim xEntity As UCClient.dbPacket

        ' The peer is preferred over the device, in the same way as Entity.
        xEntity = If(m_Peer, CType(m_Device, UCClient.dbPacket))
        ' With no entity, only the picture and the name boxes are reset, while m_State and the
        ' overlays keep their last values. The Exit Sub also skips the overlay parenting below.
        If xEntity Is Nothing Then
            Me.picState.Image = EntityPicture(EntityType, "UNKNOWN", 0)
            Me.txtShortName.Text = ""
            Me.txtName.Text = QT("Unknown", False, "", "")
            Exit Sub
        End If

        ' Uses the entity's own Type attribute when it has one, otherwise EntityType. The
        ' comparisons below are case sensitive, so a lower-case type never selects the DEVICE/USER
        ' branch.
        sEntityType = xEntity.Attribute("Type", EntityType)

        ' Text is assigned only when it changes, to avoid needless repaints on every update.
        If Me.txtShortName.Text <> xEntity.Value("ShortName") Then Me.txtShortName.Text = xEntity.Value("ShortName")
        If Me.txtName.Text <> xEntity.Value("Name") Then Me.txtName.Text = xEntity.Value("Name")
        ' When both names match, the long name moves to the short name's place and the short box
        ' is emptied. Both statements depend on the If, and on the next Redraw the short name is
        ' restored first and then cleared again.
        If Me.txtShortName.Text = Me.txtName.Text Then Me.txtName.Left = Me.txtShortName.Left : Me.txtShortName.Text = ""

        ' The state picture is rebuilt only when the state string changes. An entity without a
        ' State reads as "UNKNOWN".
        If m_State <> xEntity.Value("State", "UNKNOWN") Then
            m_State = xEntity.Value("State", "UNKNOWN")
            '--If the entity is device or user, update the picstate control.
            If sEntityType = "DEVICE" Or sEntityType = "USER" Then
                Me.picState.SizeMode = PictureBoxSizeMode.CenterImage
                Me.picState.Height = 20
                Me.picState.Image = EntityPicture(sEntityType, m_State, 0)
            ElseIf Len(xEntity.Id) > 0 Then
                Me.picState.SizeMode = PictureBoxSizeMode.CenterImage
                Me.picState.Height = 20
                Me.picState.Image = m_Peer.Picture
            End If
        End If

        ' The overlays use the same change check, with "" as the default value.
        If m_Direction <> xEntity.Value("DirectionState", "") Then
            m_Direction = xEntity.Value("DirectionState", "")
            Me.picDirection.Image = EntityPicture("Direction", m_Direction, 0)
        End If

        If m_UserState <> xEntity.Value("UserState", "") Then
            m_UserState = xEntity.Value("UserState", "")
            Me.picUserState.Image = EntityPicture("UserState", m_UserState, 0)
        End If

        Select Case Style
            Case PresenceStyles.SingleLine
                Me.txtSecondLine.Text = ""
                ' Text is cut to 50 characters before Proper; the message below is cut to 100.
                Me.txtState.Text = Proper(Mid(xEntity.Value("State"), 1, 50), False)
            Case PresenceStyles.Status
                ' Falls back through nested defaults: AbsenceText if present, else UserState, else
                ' State. For example, a user with no absence text but UserState "lunch" shows
                ' "Lunch", assuming Proper capitalises it.
                Me.txtSecondLine.Text = Proper(Mid(xEntity.Value("AbsenceText", xEntity.Value("UserState", xEntity.Value("State"))), 1, 50), False)
            Case PresenceStyles.ContactName
                Me.txtSecondLine.Text = xEntity.Value("ContactState")
            Case PresenceStyles.Department
                ' The Department and SkillGroup styles show fixed labels, not entity data.
                Me.txtSecondLine.Text = "Department"
            Case PresenceStyles.SkillGroup
                Me.txtSecondLine.Text = "Skill group"
        End Select
        ' These two boxes are filled whatever the style is.
        Me.txtUserState.Text = Proper(Mid(xEntity.Value("UserState"), 1, 50), False)
        Me.txtMessage.Text = Proper(Mid(xEntity.Value("AbsenceText"), 1, 100), False)

        ' Nests the pictures so the overlays draw at the top-left over the state picture:
        ' direction inside user state, user state inside state. This is done again on every full
        ' Redraw.
        Me.picUserState.Parent = Me.picState
        Me.picUserState.Location = New Point(0, 0)
        Me.picDirection.Parent = Me.picUserState
        Me.picDirection.Location = New Point(0, 0)
        Me.picUserState.BringToFront()
        Exit Sub

        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Redraw")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Public Sub Redraw(ByVal Packet As UCClient.dbPacket)
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        If Packet Is Nothing Then Exit Sub
        ' A packet with no Id is ignored whole, even when it carries other fields.
        If Len(Packet.Id) = 0 Then Exit Sub
        ' The first packet creates the device record itself, so a control that was never
        ' initialized can be driven only by packets.
        If m_Device Is Nothing Then m_Device = New UCClient.Entity(Packet, Nothing)

        ' Each field takes the packet's value when present and otherwise keeps the stored one. For
        ' example, a packet holding only State "RINGING" changes just the state and leaves the
        ' names as they were.
        m_Device.Value("Id") = Packet.Value("Id", m_Device.Value("Id"))
        m_Device.Value("ShortName") = Packet.Value("ShortName", m_Device.Value("ShortName"))
        m_Device.Value("Name") = Packet.Value("Name", m_Device.Value("Name"))
        m_Device.Value("State") = Packet.Value("State", m_Device.Value("State"))
        m_Device.Value("DirectionState") = Packet.Value("DirectionState", m_Device.Value("DirectionState"))
        m_Device.Value("UserState") = Packet.Value("UserState", m_Device.Value("UserState"))
        m_Device.Value("DirectionState") = Packet.Value("DirectionState", m_Device.Value("DirectionState"))
        m_Device.Value("ContactState") = Packet.Value("ContactState", m_Device.Value("ContactState"))
        m_Device.Value("AbsenceText") = Packet.Value("AbsenceText", m_Device.Value("AbsenceText"))

        ' Keeps the long name at least 30 pixels right of the short name's width; it only ever
        ' moves right here. With a short-name width of 60 and a left of 70, it stays at 90.
        txtName.Left = Math.Max(txtShortName.Width + 30, txtName.Left)

        ' If a peer is also set, the Redraw below shows the peer and not the merged device data.
        Redraw()
        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Redraw2")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Swaps only the state picture and leaves m_State alone. NORMAL redraws the cached state,
    ''' ALTERNATE shows the UNKNOWN picture, and any other directive, matched without regard to
    ''' case, does nothing.
    ''' </summary>
    Public Sub Redraw(ByVal sDirective As String)
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        Select Case UCase(sDirective)
            Case "NORMAL"
                picState.Image = EntityPicture(EntityType, m_State, 0)
            Case "ALTERNATE"
                picState.Image = EntityPicture(EntityType, "UNKNOWN", 0)
        End Select
        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Redraw3")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Accepts the same names as SetProperty, ignoring case. An unknown name returns "" instead of
    ''' a number.
    ''' </summary>
    Public Function GetProperty(ByVal sPropertyName As String) As Object
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        Select Case UCase(sPropertyName)
            Case "PICTURE.WIDTH"
                Return Me.picState.Width
            Case "SHORTNAME.WIDTH"
                Return Me.txtShortName.Width
        End Select
        Return ""
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.GetProperty")
        Resume Next
        '---------------------------------------------------------------------------
    End Function

    Public Sub SetProperty(ByVal sPropertyName As String, ByVal oValue As Object)
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        Select Case UCase(sPropertyName)
            Case "PICTURE.WIDTH"
                ' The short name and the second line start 10 pixels right of the picture, so a
                ' width of 32 puts both at left 42.
                Me.picState.Width = oValue
                Me.txtShortName.Left = oValue + 10
                Me.txtSecondLine.Left = oValue + 10
            Case "SHORTNAME.WIDTH"
                Me.txtShortName.Width = oValue
                ' An empty short name lets the long name take its place. Otherwise the long name
                ' goes 2 pixels past the short name's right edge: width 60 at left 42 gives 104.
                If Len(Me.txtShortName.Text) = 0 Then
                    Me.txtName.Left = Me.txtShortName.Left
                Else
                    Me.txtName.Left = oValue + Me.txtShortName.Left + 2
                End If
        End Select
        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.SetProperty")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Private Sub Presence_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseClick, txtName.MouseClick, txtMessage.MouseClick, txtUserState.MouseClick, txtSecondLine.MouseClick, txtShortName.MouseClick, picState.MouseClick, SecondLine.MouseClick, picDirection.MouseClick, picUserState.MouseClick
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        Dim xActions As UCClient.dbPacket
        Dim xAction As UCClient.dbPacket
        Dim oItem As ToolStripItem

        ' Only the right button opens a menu; other clicks on any child control do nothing.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If m_Menu IsNot Nothing Then m_Menu.Dispose()
            m_Menu = New ContextMenuStrip

            '--I should already have the device in memory. So... no need to create a new packet.
            xActions = gSession.CommonDevice.GetActions(Entity, EntityType)

            ' One item per action subpacket: its Text becomes the caption, its Picture names an
            ' image resource, and its Action is kept in Tag for m_Menu_ItemClicked.
            For Each xAction In xActions.SubPackets
                oItem = m_Menu.Items.Add(xAction.Value("Text"), Resources.GetPicture(xAction.Value("Picture")))
                oItem.Tag = xAction.Value("Action")
            Next
            ' Opens relative to the control that was clicked, 4 pixels right of and 8 pixels above
            ' the pointer.
            m_Menu.Show(sender, e.X + 4, e.Y - 8)
        End If

        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Presence_MouseClick")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Wired to the control and all of its children, because moving between children raises leave
    ''' and enter in turn.
    ''' </summary>
    Private Sub Presence_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter, txtName.MouseEnter, txtMessage.MouseEnter, txtUserState.MouseEnter, txtSecondLine.MouseEnter, txtShortName.MouseEnter, picState.MouseEnter, SecondLine.MouseEnter, picDirection.MouseEnter, picUserState.MouseEnter
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        If Me.BackColor <> Color.FromKnownColor(KnownColor.Highlight) Then
            m_BackColor = Me.BackColor
            Me.BackColor = Color.FromKnownColor(KnownColor.Highlight)
        End If
        Me.SecondLine.BackColor = Me.BackColor

        Me.ForeColor = Color.FromKnownColor(KnownColor.HighlightText)

        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Presence_MouseEnter")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    ''' <summary>
    ''' Restores the saved background, but always sets the second line to white, whatever it was
    ''' before the highlight.
    ''' </summary>
    Private Sub Presence_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave, txtName.MouseLeave, txtMessage.MouseLeave, txtUserState.MouseLeave, txtSecondLine.MouseLeave, txtShortName.MouseLeave, SecondLine.MouseLeave, picState.MouseLeave, picDirection.MouseLeave, picUserState.MouseLeave
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        Me.BackColor = m_BackColor
        Me.SecondLine.BackColor = Color.White
        Me.ForeColor = Color.FromKnownColor(KnownColor.ControlText)

        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.Presence_MouseLeave")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Sub RingTimer_Tick(ByVal Quarter As Integer)
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------

        ' The timer ticks on a pool thread; the picture is changed on the UI thread.
        If Me.InvokeRequired Then
            BeginInvoke(New RingTimerClass.TickEventHandler(AddressOf RingTimer_Tick), Quarter)
            Exit Sub
        End If

        ' For a ringing state, quarter 0 shows the state and quarter 2 shows UNKNOWN, so it blinks
        ' once per four-quarter cycle.
        If m_State = "RINGING" Then
            Select Case Quarter
                Case 0
                    picState.Image = EntityPicture(EntityType, m_State, 0)
                Case 2
                    picState.Image = EntityPicture(EntityType, "UNKNOWN", 0)
            End Select
            Exit Sub
        End If

        ' For a held state, the picture alternates on every quarter, which blinks twice as fast as
        ' ringing.
        If m_State = "HELD" Then
            Select Case Quarter
                Case 0, 2
                    picState.Image = EntityPicture(EntityType, m_State, 0)
                Case 1, 3
                    picState.Image = EntityPicture(EntityType, "UNKNOWN", 0)
            End Select
            Exit Sub
        End If
        ' Any other state is left unchanged, so a call that stops ringing keeps whichever picture
        ' was showing until Redraw or Redraw("NORMAL") sets it.
        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.RingTimer_Tick")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

    Private Sub m_Menu_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles m_Menu.ItemClicked
        '---------------------------------------------------------------------------
        On Error GoTo ErrorHandler
        '---------------------------------------------------------------------------
        RaiseEvent DoAction(e.ClickedItem.Tag, Nothing)
        Exit Sub
        '---------------------------------------------------------------------------
ErrorHandler:
        Common.DealError(Err.Description & "  @  PresenceItem.m_Menu_ItemClicked")
        Resume Next
        '---------------------------------------------------------------------------
    End Sub

End Class
