''' <summary>
''' A message as rich text: Chat's composer and its bubbles, and the body of a message preview.
''' Enter, Ctrl+Enter and Esc in the box are raised as events; the two Enter events come after
''' the box has taken the key, so the line break is already in the text (RemoveLastCharacter takes
''' it out again).
''' </summary>
Public Class ctlMessage3
    Inherits System.Windows.Forms.UserControl

    Public Event EnterPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CtrlEnterPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event EscapePressed(ByVal sender As Object, ByVal e As System.EventArgs)

    Friend WithEvents rtb As System.Windows.Forms.RichTextBox

    Private m_FromText As String = ""
    Private m_AllowExpand As Boolean = False
    ' The Enter key pressed down ("ENTER" or "CTRLENTER"), raised when it comes up.
    Private m_EnterKey As String = ""

    Public Sub New()
        rtb = New System.Windows.Forms.RichTextBox
        rtb.Dock = DockStyle.Fill
        rtb.BorderStyle = System.Windows.Forms.BorderStyle.None
        rtb.ScrollBars = RichTextBoxScrollBars.Vertical
        Me.Controls.Add(rtb)
    End Sub

    Public Property [Readonly]() As Boolean
        Get
            Return rtb.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            rtb.ReadOnly = Value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return rtb.Text
        End Get
        Set(ByVal Value As String)
            rtb.Text = Value
        End Set
    End Property

    Public Property Rtf() As String
        Get
            Return rtb.Rtf
        End Get
        Set(ByVal Value As String)
            rtb.Rtf = Value
            ' Mono reads an Rtf of one empty paragraph (the composer's) as a line break, where
            ' Windows reads it as no text.
            If rtb.Text = vbLf Then rtb.Clear()
        End Set
    End Property

    ' The sender's name shown with the message; kept for the caller, the box itself shows only
    ' the text.
    Public Property FromText() As String
        Get
            Return m_FromText
        End Get
        Set(ByVal Value As String)
            m_FromText = Value
        End Set
    End Property

    ' The colour behind the text.
    Public Property MessageColor() As Color
        Get
            Return rtb.BackColor
        End Get
        Set(ByVal Value As Color)
            rtb.BackColor = Value
        End Set
    End Property

    ' True: the control grows to show all its text (SizeToFit) and has no scroll bar. False: it
    ' keeps its height and scrolls.
    Public Property AllowExpand() As Boolean
        Get
            Return m_AllowExpand
        End Get
        Set(ByVal Value As Boolean)
            m_AllowExpand = Value
            rtb.ScrollBars = IIf(Value, RichTextBoxScrollBars.None, RichTextBoxScrollBars.Vertical)
        End Set
    End Property

    Public Sub Clear()
        rtb.Clear()
    End Sub

    ' Removes the character just before the caret: the line break that Enter put in.
    Public Sub RemoveLastCharacter()
        On Error GoTo eTrap
        If rtb.SelectionStart = 0 Then Exit Sub
        rtb.Select(rtb.SelectionStart - 1, 1)
        rtb.SelectedText = ""
        Exit Sub
eTrap:
        DealError(Err.Description & "  @  ctlMessage3.RemoveLastCharacter")
        Resume Next
    End Sub

    ' Sets the height to that of the text at the current width. Without AllowExpand the control
    ' only shrinks to its text, never grows past its height.
    Public Sub SizeToFit()
        On Error GoTo eTrap
        Dim iHeight As Integer = rtb.Font.Height
        If rtb.TextLength > 0 Then iHeight += rtb.GetPositionFromCharIndex(rtb.TextLength - 1).Y
        iHeight += Me.Height - rtb.ClientSize.Height + 2
        If m_AllowExpand OrElse iHeight < Me.Height Then Me.Height = iHeight
        Exit Sub
eTrap:
        DealError(Err.Description & "  @  ctlMessage3.SizeToFit")
        Resume Next
    End Sub

    Private Sub rtb_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtb.KeyDown
        Select Case e.KeyCode
            Case Keys.Enter
                m_EnterKey = IIf(e.Control, "CTRLENTER", "ENTER")
            Case Keys.Escape
                RaiseEvent EscapePressed(Me, EventArgs.Empty)
        End Select
    End Sub

    Private Sub rtb_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles rtb.KeyUp
        If e.KeyCode <> Keys.Enter Then Exit Sub
        Dim sKey As String = m_EnterKey
        m_EnterKey = ""
        If sKey = "CTRLENTER" Then
            RaiseEvent CtrlEnterPressed(Me, EventArgs.Empty)
        ElseIf sKey = "ENTER" Then
            RaiseEvent EnterPressed(Me, EventArgs.Empty)
        End If
    End Sub

    ' A click on the text is a click on the message.
    Private Sub rtb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtb.Click
        Me.OnClick(e)
    End Sub

End Class
