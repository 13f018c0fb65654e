''' <summary>
''' Hosts one settings editor control under a section caption and grows or shrinks its own height to
''' fit it. SetConfigControl parents the editor, anchors both to stretch horizontally, passes it the
''' config packet through a late-bound setValues call, and then follows the editor's later Resize
''' events. Initialize sets the caption and the expander image, and the Expanded flag then drives
''' ResizeHeight, which raises ExpandCollapse so a container can re-lay out its panels. Each method
''' sends runtime errors to DealError and resumes at the statement after the one that failed.
''' </summary>
<System.ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner, System.Design")> _
Public Class ctlConfigPanel

    ''' <summary>
    ''' The editor sits below the caption strip at (7,38) and is 19 pixels narrower than the panel,
    ''' which is made 54 pixels taller than it, so a 100-pixel editor gives a 154-pixel panel.
    ''' setValues is resolved at run time, so ctl must expose a setValues method that accepts the
    ''' packet, or the error goes to DealError.
    ''' </summary>
    Public Sub SetConfigControl(ByVal sSection As String, ByVal ctl As Control, ByVal xConfig As UCClient.dbPacket)
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.SetConfigControl")
        Resume Next
skiperrorhandler:

        lblSection.Text = sSection

        ctl.Parent = Me
        ctl.Location = New Point(7, 38)
        Me.Visible = True
        ctl.Visible = True
        ctl.Width = Me.Width - 19
        Me.Size = New Size(Me.Width, ctl.Height + 54)
        Me.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ctl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Visible = True
        ctl.Visible = True

        AddHandler ctl.Resize, AddressOf ctl_Resize

        CObj(ctl).setValues(xConfig)

    End Sub

    ''' <summary>
    ''' Applies the same 54-pixel allowance as SetConfigControl whenever the hosted editor changes
    ''' height; sender is late-bound and is taken to be that editor.
    ''' </summary>
    Private Sub ctl_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.ctl_Resize")
        Resume Next
skiperrorhandler:
        Me.Size = New Size(Me.Width, sender.Height + 54)
    End Sub

    ''' <summary>
    ''' Panels initialised through this overload start expanded.
    ''' </summary>
    Public Sub Initialize(ByVal sCaption As String)
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.Initialize")
        Resume Next
skiperrorhandler:
        Initialize(sCaption, True)
    End Sub

    Public Sub Initialize(ByVal sCaption As String, ByVal bExpanded As Boolean)
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.Initialize")
        Resume Next
skiperrorhandler:

        lblGap.Visible = True
        lblGap.SendToBack()
        HLabel.SendToBack()


        lblSection.Text = QT(sCaption, False, "", "")

        lblPic.Visible = True
        ' The image follows the state: PanelClose while expanded and PanelOpen while collapsed,
        ' the same pairing that lblPic_Click, Expand and Collapse use.
        lblPic.Image = IIf(bExpanded, My.Resources.PanelClose, My.Resources.PanelOpen)
        Expanded = bExpanded
        lblPic.Left = Me.Width - 24

        ResizeHeight()

    End Sub

    ''' <summary>
    ''' A collapsed panel is fixed at 30 pixels. An expanded one fits the lowest child's Bottom plus
    ''' 10, so a child ending at 154 gives 164. ExpandCollapse is raised in both cases, after the
    ''' height is set.
    ''' </summary>
    Public Sub ResizeHeight()
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.ResizeHeight")
        Resume Next
skiperrorhandler:

        Dim iHeight As Integer = 0

        If Not Expanded Then
            Me.Height = 30
        Else
            For Each ctl As Control In Me.Controls
                If ctl.Bottom > iHeight Then iHeight = ctl.Bottom
            Next
            Me.Height = iHeight + 10
        End If

        RaiseEvent ExpandCollapse()

    End Sub

    Private Sub lblPic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPic.Click

        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.lblPic_Click")
        Resume Next
skiperrorhandler:

        Expanded = Not Expanded

        If Expanded Then
            lblPic.Image = My.Resources.PanelClose
        Else
            lblPic.Image = My.Resources.PanelOpen
        End If

        ResizeHeight()
    End Sub

    ''' <summary>
    ''' ResizeHeight reads this flag, so change it through Expand, Collapse or Initialize, which
    ''' keep the image and the height in step with it.
    ''' </summary>
    Public Expanded As Boolean = True

    Public Sub Expand()
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.Expand")
        Resume Next
skiperrorhandler:

        Expanded = True
        lblPic.Image = My.Resources.PanelClose
        ResizeHeight()
    End Sub

    Public Sub Collapse()
        On Error GoTo errorhandler

        GoTo skiperrorhandler
errorhandler:
        DealError(Err.Description & " @ ctlPanel.Collapse")
        Resume Next
skiperrorhandler:

        Expanded = False
        lblPic.Image = My.Resources.PanelOpen
        ResizeHeight()
    End Sub

    Public Event ExpandCollapse()
End Class
