' A WinForms control that shows one chat message as a speech bubble or, in edit mode, as a compose
' box with a recipient field and a body field. Render stores the packet, fills the labels and text
' boxes, then calls Redraw, which chooses one of three layouts and sets the control's own height
' from the bubble. Quote_Paint draws the bubble border. GetValues reads the compose fields back
' out, and txtDest_Update appends recipients with a marked style. Each method apart from the Edit
' property sends errors to DealError and resumes at the next statement, so a failure leaves the
' layout partly applied rather than aborted.
Imports UCClient

Friend Class ctlMessage
    Public Id As String = ""
    Private m_Edit As Boolean = False
    Private m_Config As dbPacket
    ''' <summary>
    ''' Padding in pixels between Body and the Quote border on each side, so it is added twice to
    ''' widths and heights.
    ''' </summary>
    Private m_QuotePad As Integer = 2
    ''' <summary>
    ''' Extra pixels added below Quote when setting the control height, which spaces stacked
    ''' messages apart.
    ''' </summary>
    Private m_Gap As Integer = 2

    Public Delegate Sub DoActionEventHandler(ByVal sAction As String, ByVal xValues As dbPacket)
    Public Event DoAction As DoActionEventHandler
    ''' <summary>
    ''' Has the same signature as txtDest_Update.
    ''' </summary>
    Public Delegate Sub delegate_txtDest_Update(ByVal sText As String, ByVal bValid As Boolean)

    Public Property Edit() As Boolean
        Get
            Return m_Edit
        End Get
        Set(ByVal value As Boolean)
            m_Edit = value
        End Set
    End Property

    Public Sub Render(ByVal Packet As dbPacket)
        On Error GoTo ErrorHandler
        m_Config = Packet
        ' An empty packet replaces Nothing so that the key lookups below still run.
        If m_Config Is Nothing Then
            m_Config = New dbPacket
        End If

        Id = m_Config.Id

        If Edit Or m_Config Is Nothing Then
            ' In edit mode, any text already in Body becomes the editable draft, and Body is
            ' cleared.
            txtBody.Text = Body.Text
            Body.Text = ""
        Else
            Body.Text = "To: " & m_Config("Destination") & vbCrLf & m_Config("Body")
        End If


        From.Text = m_Config("CreateUser\Name")
        DateTime.Text = NiceDateTime(m_Config("Sent"), False)
        txtDest.Text = m_Config("Destination")

        ' Redraw measures the widths of From, DateTime and Body, so it has to run after their text
        ' is set.
        Redraw()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.Render")
        Resume Next

    End Sub


    Private Sub Quote_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Quote.Paint
        On Error GoTo ErrorHandler
        Dim p As New Pen(Color.FromArgb(&HFF7B9EBD))
        ' All four edges start one pixel in from the top-left, so the pixel at (0,0) is never
        ' drawn.
        e.Graphics.DrawLine(p, 1, 0, Quote.Width - 1, 0)
        e.Graphics.DrawLine(p, 1, Quote.Height - 1, Quote.Width - 1, Quote.Height - 1)
        e.Graphics.DrawLine(p, Quote.Width - 1, 1, Quote.Width - 1, Quote.Height - 1)
        e.Graphics.DrawLine(p, 0, 1, 0, Quote.Height - 1)
        p.Dispose()

        ' txtDest is only visible in the compose layout, so the dotted rule 3 px above txtBody
        ' appears only there.
        If txtDest.Visible Then
            p = New Pen(Color.FromArgb(&HFF7B9EBD))
            p.DashStyle = Drawing2D.DashStyle.Dot
            e.Graphics.DrawLine(p, txtBody.Left, txtBody.Top - 3, txtBody.Right, txtBody.Top - 3)
            p.Dispose()
        End If
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.Quote_Paint")
        Resume Next
    End Sub

    Private Sub ctlMessage_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        On Error GoTo ErrorHandler
        ' When a recipient is already filled in but there is no body yet, focus goes straight to
        ' the body.
        If Len(txtDest.Text) > 0 And Len(txtBody.Text) = 0 Then
            txtBody.Focus()
        End If
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.GotFocus")
        Resume Next
    End Sub


    Public Sub Redraw()
        On Error GoTo ErrorHandler
        Dim X As Integer
        ' Compose layout: a fixed 70 px box spanning the control with a 3 px margin on each side.
        If Edit Or m_Config Is Nothing Then
            Quote.Height = 70
            From.Visible = False
            DateTime.Visible = False

            Quote.Left = 3
            Quote.Width = Me.Width - 6

            txtDest.Left = ToLabel.Left + ToLabel.Width + 2


            ' This gives txtBody the same margin on both sides. For example, Me.Width 300 gives
            ' Quote.Width 294, and with txtBody.Left 5 the body width is 284.
            txtBody.Width = Quote.Width - (txtBody.Left * 2)
            txtDest.Width = txtBody.Width - txtDest.Left - 15

            txtBody.Height = Quote.Height - txtBody.Top - 4

            txtDest.Visible = True
            txtBody.Visible = True
            ToLabel.Visible = True

            ' The corner pictures are placed from Quote's size, so they move when its width
            ' changes.
            picTl.Location = New Point(0, 0)
            picTR.Location = New Point(Quote.Width - picTR.Width, 0)
            picBL.Location = New Point(0, Quote.Height - picBL.Height)
            picBR.Location = New Point(Quote.Width - picBR.Width, Quote.Height - picBL.Height)


        ElseIf (gSession IsNot Nothing AndAlso gSession.User IsNot Nothing AndAlso UCase(m_Config("CreateUserId")) = UCase(gSession.User.Id)) OrElse m_Config("ReplyAddress", "x") = m_Config("Destination", "y") Then
            'My Message or Threaded Reply, so put on Right
            From.Visible = True
            DateTime.Visible = True
            txtDest.Visible = False
            txtBody.Visible = False
            ToLabel.Visible = False

            ' X is the width of the name and date column, at least 30 px. With From 50 and
            ' DateTime 70, X is 70, From.Left is 21 and DateTime.Left is 0, which right-aligns
            ' both at X.
            X = Math.Max(30, Math.Max(From.Width, DateTime.Width))
            From.Left = X - From.Width + 1
            DateTime.Left = X - DateTime.Width
            ' This caps Body's width so the text wraps, and a height of 0 leaves the height
            ' unlimited.
            Body.MaximumSize = New Size(Me.Width - X - (m_QuotePad * 2) - 8, 0)

            ' Quote is sized from Body's width after the wrap.
            Quote.Width = Body.Width + (m_QuotePad * 2)

            Body.Left = m_QuotePad
            Body.Top = m_QuotePad

            Quote.Left = X + 10

            ' A body taller than the parent allows is clipped with an ellipsis. With a parent
            ' height of 200 and a pad of 2, the limit is 201.
            If Body.Height > Me.Parent.Height - (m_QuotePad * 2) + 5 Then
                Body.AutoSize = False
                Body.AutoEllipsis = True
                Body.Height = Me.Parent.Height - (m_QuotePad * 2) + 5
            End If
            Quote.Height = Body.Height + (m_QuotePad * 2)

            ' picL overlaps Quote's left edge by one pixel so the tail joins the border.
            picL.Left = Quote.Left - picL.Width + 1

            picR.Visible = False
            picL.Visible = True

        Else
            'Someone sent message to me or to someone else
            From.Visible = True
            DateTime.Visible = True
            txtDest.Visible = False
            txtBody.Visible = False
            ToLabel.Visible = False

            ' Here the name and date column sits at the right edge, and the bubble is placed 8 px
            ' to its left.
            X = Math.Max(30, Math.Max(From.Width, DateTime.Width))
            From.Left = Me.Width - X
            DateTime.Left = From.Left

            Body.MaximumSize = New Size(Me.Width - X - (m_QuotePad * 2) - 5, 0)

            Quote.Width = Body.Width + (m_QuotePad * 2)

            Body.Left = m_QuotePad
            Body.Top = m_QuotePad

            Quote.Left = From.Left - Quote.Width - 8

            If Body.Height > Me.Parent.Height - (m_QuotePad * 2) + 5 Then
                Body.AutoSize = False
                Body.AutoEllipsis = True
                Body.Height = Me.Parent.Height - (m_QuotePad * 2) + 5
            End If
            Quote.Height = Body.Height + (m_QuotePad * 2)

            ' picR overlaps Quote's right edge by one pixel.
            picR.Left = Quote.Left + Quote.Width - 1

            picR.Visible = True
            picL.Visible = False

        End If

        ' The control's height follows the bubble, so stacked messages take only the space they
        ' need.
        Me.Height = Quote.Height + m_Gap

        ' Invalidate forces a repaint so the border is redrawn at the new size.
        Quote.Invalidate()
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.Redraw")
        Resume Next
    End Sub


    Public Function GetValues() As dbValues
        On Error GoTo ErrorHandler
        Dim mValues As New dbValues
        Dim mId As String
        mValues("Text") = txtBody.Text
        mValues("Destination") = txtDest.Text

        ' A reply keeps its thread id.
        mId = m_Config("ThreadMessageId")
        If Len(mId) = 0 Then mId = GetGuid(False) 'if this is original message, then threadmessageid = this messages messageid.
        mValues("ThreadMessageId") = mId

        Return mValues
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.GetValues")
        Resume Next
    End Function

    Public Sub txtDest_Update(ByVal sText As String, ByVal bValid As Boolean)
        On Error GoTo ErrorHandler
        ' mStart is the offset where the new name will begin. For "Ann" (3 characters), appending
        ' "; " moves it to 5.
        Dim mStart As Integer = Len(txtDest.Text)

        If mStart > 0 Then
            txtDest.AppendText("; ")
            mStart = mStart + 2
        End If

        txtDest.AppendText(sText)
        txtDest.SelectionStart = mStart
        txtDest.SelectionLength = Len(sText)
        ' Valid recipients are underlined and invalid ones are struck out.
        If bValid Then
            txtDest.SelectionFont = New Font(txtDest.Font.Name, txtDest.Font.Size, FontStyle.Underline)
        Else
            txtDest.SelectionFont = New Font(txtDest.Font.Name, txtDest.Font.Size, FontStyle.Strikeout)
        End If
        ' The caret moves to the end with a regular font, so text typed next carries no styling.
        txtDest.SelectionStart = Len(txtDest.Text)
        txtDest.SelectionLength = 0
        txtDest.SelectionFont = New Font(txtDest.Font.Name, txtDest.Font.Size, FontStyle.Regular)
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.txtDest_Update")
        Resume Next
    End Sub

    Private Sub txtDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDest.Enter
        On Error GoTo ErrorHandler
        ' Entering the field clears every underline and strikeout mark, leaving the caret at the
        ' start.
        txtDest.SelectionStart = 0
        txtDest.SelectionLength = Len(txtDest.Text)
        txtDest.SelectionFont = New Font(txtDest.Font.Name, txtDest.Font.Size, FontStyle.Regular)

        txtDest.SelectionLength = 0
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.txtDest_Enter")
        Resume Next
    End Sub

    Private Sub ctlMessage_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo ErrorHandler
        ' Resizing does not re-run Redraw, so the layout only updates when Redraw is called.
        Exit Sub
ErrorHandler:
        DealError(Err.Description & " @ ctlMessage.ctlMessage_Resize")
        Resume Next
    End Sub


End Class
