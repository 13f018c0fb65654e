''' <summary>
''' A popup picker that shows either the emoticon panel or the font-style panel at a given screen
''' position as a modal dialog, then returns the code string picked by a click. Clicking an emoticon
''' or a style label stores its code in m_Text and closes the form. Losing focus or any key press
''' closes it without setting a value, so the caller gets whatever m_Text already held, which starts
''' as an empty string.
''' </summary>
Public Class frmMsgOptions
    ''' <summary>
    ''' Result read by ShowEmo and ShowFont; neither function clears it before showing the dialog.
    ''' </summary>
    Dim m_Text As String = ""
    Public Sub New()

        InitializeComponent()


    End Sub

    Public Function ShowEmo(ByVal _Location As Point) As String
        On Error GoTo ErrHandle
GoOn:
        pnlEmo.Top = 0
        pnlEmo.Visible = True
        Me.Location = _Location
        ' ShowDialog blocks until a handler calls Close, so m_Text is read only after the user
        ' picks or dismisses.
        Me.ShowDialog()

        Return m_Text
' After reporting an error, Resume GoOn runs the panel setup again and shows the dialog again.
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.ShowEmo")
        Resume GoOn
    End Function

    Public Function ShowFont(ByVal _Location As Point) As String
        On Error GoTo ErrHandle
GoOn:
        pnlFont.Top = 0
        pnlFont.Visible = True
        Me.Location = _Location
        Me.ShowDialog()

        Return m_Text
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.ShowFont")
        Resume GoOn
    End Function
    Private Sub frmMsgOptions_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles Me.Deactivate

        On Error GoTo ErrHandle
GoOn:

        Me.Close()
        Exit Sub
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.ShowEmo")
        Resume GoOn
    End Sub

    Private Sub emo_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles emo1.Click, emo2.Click, emo3.Click, emo4.Click

        On Error GoTo ErrHandle
GoOn:
        ' sender.Name is resolved late-bound; a name outside these cases leaves m_Text unchanged,
        ' and clicking emo3, for example, returns ";-)".
        Select Case sender.Name
            Case "emo1"
                m_Text = ":-)"
            Case "emo2"
                m_Text = ":-("
            Case "emo3"
                m_Text = ";-)"
            Case "emo4"
                m_Text = ":-S"
        End Select

        Me.Close()
        Exit Sub
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.emo_Click")
        Resume GoOn
    End Sub

    Private Sub frmMsgOptions_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
    Handles Me.KeyPress
        On Error GoTo ErrHandle
GoOn:

        Me.Close()
        Exit Sub
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.frmMsgOptions_KeyPress")
        Resume GoOn
    End Sub

    Private Sub lblBold_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles lblBold.Click, lblItalic.Click, lblUnderline.Click
        On Error GoTo ErrHandle
GoOn:
        Select Case sender.Name
            Case "lblBold"
                ' The single-letter style codes are returned to the caller of ShowFont.
                m_Text = "B"
            Case "lblItalic"
                m_Text = "I"
            Case "lblUnderline"
                m_Text = "U"
        End Select

        Me.Close()
        Exit Sub
ErrHandle:
        Call Common.DealError(Err.Description & "  @  frmMsgOptions.emo_Click")
        Resume GoOn
    End Sub
End Class
