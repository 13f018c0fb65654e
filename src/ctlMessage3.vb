''' <summary>
''' A message as rich text: Chat's composer and its bubbles, and the body of a message preview.
''' Enter, Ctrl+Enter and Esc in the box are raised as events; the two Enter events come after
''' the box has taken the key, so the line break is already in the text (RemoveLastCharacter takes
''' it out again).
''' Text carries bold and underline as the #BD1#...#BD0# and #UL1#...#UL0# tokens of a sent message
''' (MessageHistory reads them); a composer (not read-only) has an emoticon and a font button.
''' </summary>
Public Class ctlMessage3
    Inherits System.Windows.Forms.UserControl

    Public Event EnterPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event CtrlEnterPressed(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event EscapePressed(ByVal sender As Object, ByVal e As System.EventArgs)

    Friend WithEvents rtb As System.Windows.Forms.RichTextBox
    Friend WithEvents btnEmo As Button
    Friend WithEvents btnFont As Button
    Private pnlOptions As Panel

    Private m_FromText As String = ""
    Private m_AllowExpand As Boolean = False
    ' The Enter key pressed down ("ENTER" or "CTRLENTER"), raised when it comes up.
    Private m_EnterKey As String = ""
    ' The text last set, with its tokens.
    Private m_Text As String = ""
    Private Const TokenPattern As String = "(#BD[01]#|#UL[01]#)"

    Public Sub New()
        rtb = New System.Windows.Forms.RichTextBox
        rtb.Dock = DockStyle.Fill
        rtb.BorderStyle = System.Windows.Forms.BorderStyle.None
        rtb.ScrollBars = RichTextBoxScrollBars.Vertical
        Me.Controls.Add(rtb)
        btnEmo = New Button With {.Name = "btnEmo", .Text = ":)", .Dock = DockStyle.Top, .Height = 26, .FlatStyle = FlatStyle.Flat}
        btnFont = New Button With {.Name = "btnFont", .Text = "B", .Dock = DockStyle.Top, .Height = 26, .FlatStyle = FlatStyle.Flat}
        pnlOptions = New Panel With {.Dock = DockStyle.Right, .Width = 28}
        pnlOptions.Controls.AddRange(New Control() {btnFont, btnEmo})
        Me.Controls.Add(pnlOptions)
    End Sub

    Public Property [Readonly]() As Boolean
        Get
            Return rtb.ReadOnly
        End Get
        Set(ByVal Value As Boolean)
            rtb.ReadOnly = Value
            pnlOptions.Visible = Not Value
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            ' Each change of bold or underline from one character to the next is a token.
            Dim sText As String = rtb.Text
            Dim sTokens As New System.Text.StringBuilder
            Dim eStyle As FontStyle = FontStyle.Regular
            Dim iStart As Integer = rtb.SelectionStart
            Dim iLength As Integer = rtb.SelectionLength
            For i As Integer = 0 To sText.Length - 1
                rtb.Select(i, 1)
                Dim eNow As FontStyle = rtb.SelectionFont.Style And (FontStyle.Bold Or FontStyle.Underline)
                sTokens.Append(Tokens(eStyle, eNow) & sText(i))
                eStyle = eNow
            Next
            sTokens.Append(Tokens(eStyle, FontStyle.Regular))
            rtb.Select(iStart, iLength)
            Return sTokens.ToString
        End Get
        Set(ByVal Value As String)
            m_Text = Value & ""
            ' Mono's box drops the formatting that it was given before it had a window: it gets one.
            Dim hWindow As IntPtr = rtb.Handle
            rtb.Text = PlainText()
            ShowTokens()
        End Set
    End Property

    ' Sets the text between the tokens of m_Text bold or underlined.
    Private Sub ShowTokens()
        Dim eStyle As FontStyle = FontStyle.Regular
        Dim iPos As Integer = 0
        For Each sPart As String In System.Text.RegularExpressions.Regex.Split(m_Text, TokenPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Select Case UCase(sPart)
                Case "#BD1#" : eStyle = eStyle Or FontStyle.Bold
                Case "#BD0#" : eStyle = eStyle And Not FontStyle.Bold
                Case "#UL1#" : eStyle = eStyle Or FontStyle.Underline
                Case "#UL0#" : eStyle = eStyle And Not FontStyle.Underline
                Case Else
                    If eStyle <> FontStyle.Regular AndAlso sPart.Length > 0 Then
                        rtb.Select(iPos, sPart.Length)
                        rtb.SelectionFont = New Font(rtb.Font, eStyle)
                    End If
                    iPos += sPart.Length
            End Select
        Next
        rtb.Select(0, 0)
    End Sub

    ' Mono sets the whole box in one font and colour when either changes: the bold and underline
    ' of the text last set are put back while the box holds that text.
    Private Sub rtb_Restyled(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtb.FontChanged, rtb.ForeColorChanged
        If rtb.Text = PlainText() Then ShowTokens()
    End Sub

    ' The text last set, without its tokens.
    Private Function PlainText() As String
        Return System.Text.RegularExpressions.Regex.Replace(m_Text, TokenPattern, "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ' The tokens that turn bold and underline from eFrom to eTo.
    Private Shared Function Tokens(ByVal eFrom As FontStyle, ByVal eTo As FontStyle) As String
        Tokens = ""
        If (eFrom Xor eTo) And FontStyle.Bold Then Tokens &= IIf(eTo And FontStyle.Bold, "#BD1#", "#BD0#")
        If (eFrom Xor eTo) And FontStyle.Underline Then Tokens &= IIf(eTo And FontStyle.Underline, "#UL1#", "#UL0#")
    End Function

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

    ' The emoticon palette at the button (a fresh one: its choice is never reset) puts the
    ' emoticon in at the caret.
    Private Sub btnEmo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEmo.Click
        On Error GoTo eTrap
        Dim sEmo As String
        Using f As New frmMsgOptions
            sEmo = f.ShowEmo(btnEmo.PointToScreen(Point.Empty))
        End Using
        If Len(sEmo) > 0 Then rtb.SelectedText = sEmo
        rtb.Focus()
        Exit Sub
eTrap:
        DealError(Err.Description & "  @  ctlMessage3.btnEmo_Click")
        Resume Next
    End Sub

    ' The font palette at the button: B, I or U sets that style on the selection.
    Private Sub btnFont_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFont.Click
        On Error GoTo eTrap
        Dim eStyle As FontStyle
        Using f As New frmMsgOptions
            Select Case f.ShowFont(btnFont.PointToScreen(Point.Empty))
                Case "B" : eStyle = FontStyle.Bold
                Case "I" : eStyle = FontStyle.Italic
                Case "U" : eStyle = FontStyle.Underline
                Case Else : Exit Sub
            End Select
        End Using
        Dim oFont As Font = If(rtb.SelectionFont, rtb.Font)
        rtb.SelectionFont = New Font(oFont, oFont.Style Or eStyle)
        rtb.Focus()
        Exit Sub
eTrap:
        DealError(Err.Description & "  @  ctlMessage3.btnFont_Click")
        Resume Next
    End Sub

    ' A click on the text is a click on the message.
    Private Sub rtb_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtb.Click
        Me.OnClick(e)
    End Sub

End Class
