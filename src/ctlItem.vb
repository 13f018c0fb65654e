''' <summary>
''' One clickable row of a ctlSection: a 16-pixel picture and the item's text. A click shows the
''' item's page through the owning frmConfig's ItemClick, with the row's Tag as the page id.
''' </summary>
Public Class ctlItem
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' The first item any section added; frmConfig shows its page when the dialog opens.
    ''' </summary>
    Public Shared FirstItem As ctlItem

    Public WithEvents Pic As PictureBox
    Private WithEvents Label As Label
    Private m_Picture As String

    Public Sub New()
        Pic = New PictureBox()
        Pic.Location = New Point(8, 3)
        Pic.Size = New Size(16, 16)
        Pic.SizeMode = PictureBoxSizeMode.StretchImage
        Label = New Label()
        Label.AutoSize = False
        Label.Location = New Point(30, 0)
        Label.Size = New Size(130, 23)
        Label.TextAlign = ContentAlignment.MiddleLeft
        Label.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(Pic)
        Me.Controls.Add(Label)
        Me.Size = New Size(164, 23)
        Me.Cursor = Cursors.Hand
    End Sub

    Public Overrides Property Text() As String
        Get
            Return Label.Text
        End Get
        Set(ByVal Value As String)
            Label.Text = Value
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal Value As Color)
            MyBase.ForeColor = Value
            Label.ForeColor = Value
        End Set
    End Property

    Public Property PictureName() As String
        Get
            Return m_Picture
        End Get
        Set(ByVal Value As String)
            m_Picture = Value
            Pic.Image = Resources.GetPicture(Value)
        End Set
    End Property

    Private Sub Item_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click, Pic.Click, Label.Click
        On Error GoTo ErrorHandler

        CType(FindForm(), frmConfig).ItemClick(CStr(Me.Tag), Me)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  ctlItem.Item_Click")
        Resume Next
    End Sub

End Class
