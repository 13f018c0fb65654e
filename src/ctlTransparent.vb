Public Class ctlTransparent
    Private m_Percent As Integer

    Public Overrides Property Text() As String
        Get
            ' *******************************************************************
            '   Purpose : get the text message
            '
            '   Parameters: N/A
            '   Returns: The text message
            ' *******************************************************************
            Text = lblMessage.Text
        End Get
        Set(ByVal Line As String)
            ' *******************************************************************
            '   Purpose : Set the text message
            '
            '   Parameters: Text to display
            '   Returns: N/A
            ' *******************************************************************
            lblMessage.Text = Line
        End Set
    End Property

    <System.ComponentModel.Browsable(True)> _
    Public Property ShowLine() As Boolean
        Get
            ' *******************************************************************
            '   Purpose :Determines if the line should be displayed
            '
            '   Parameters: N/A
            '   Returns: True or False
            ' *******************************************************************
            ShowLine = lblLine.Visible
        End Get
        Set(ByVal bVisible As Boolean)
            ' *******************************************************************
            '   Purpose : Set the visibility of the line
            '
            '   Parameters: True or False
            '   Returns: N/A
            ' *******************************************************************
            lblLine.Visible = bVisible
        End Set
    End Property

    ''' <summary>
    ''' Shows the message at full contrast and starts the fade. Empty text is ignored and leaves the
    ''' bar as it is.
    ''' </summary>
    Public Sub Init(ByVal sText As String)
        ' *******************************************************************
        '   Purpose : make the message appear the fast way
        '
        '   Parameters: sText - the text message
        '   Returns: N/A
        ' *******************************************************************
        On Error GoTo ErrHandler

        If Len(sText) = 0 Then
            Exit Sub
        End If

        ' Calls from other threads are posted to the UI thread and return before the message
        ' appears.
        If InvokeRequired Then
            BeginInvoke(New Init_Delegate(AddressOf Init), sText)
            Exit Sub
        End If

        lblLine.Width = Me.Width

        Me.BringToFront()

        Text = sText

        ' Starting at 130 holds full contrast for four steps, since the colour factor is clamped
        ' at 100.
        m_Percent = 130

        ' Colours are set before Visible, so the bar never shows in the faded colour of an earlier
        ' message.
        Timer1_Tick(Nothing, Nothing)
        Visible = True
        Timer1.Enabled = False
        ' Toggling Enabled restarts the interval, so a new message gets a full 200 ms before the
        ' next tick.
        Timer1.Enabled = True

        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  ctlTransparent.Init")
        Resume Next
    End Sub

    ''' <summary>
    ''' Lets Init marshal itself onto the UI thread.
    ''' </summary>
    Delegate Sub Init_Delegate(ByVal sText As String)

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' *******************************************************************
        '   Purpose : gradually bring the foreground color closer
        '              to the background color, then disable the thing
        '
        '   Parameters: sender -
        '               e - 
        '   Returns: N/A
        ' *******************************************************************
        On Error GoTo ErrHandler

        ' Ticks see 120 down to -20. At -10 nothing changes, and at -20 the bar hides. That is 15
        ' ticks of 200 ms, about 3 s after Init.
        If m_Percent < -10 Then
            Timer1.Enabled = False
            Me.Visible = False
        ElseIf m_Percent >= 0 Then
            Dim R As Integer
            Dim G As Integer
            Dim B As Integer

            ' Scales the background by (100 - p)%. With background 238, p = 50 gives 119 and p = 0
            ' gives 238, so text and line vanish into the background.
            R = (100 - Math.Min(100, m_Percent)) * Me.BackColor.R / 100
            G = (100 - Math.Min(100, m_Percent)) * Me.BackColor.G / 100
            B = (100 - Math.Min(100, m_Percent)) * Me.BackColor.B / 100

            lblLine.BackColor = Color.FromArgb(R, G, B)
            lblMessage.ForeColor = lblLine.BackColor
        End If


        m_Percent -= 10

        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  ctlTransparent.Timer1_Tick")
        Resume Next
    End Sub

    Private Sub ctlTransparent_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
