Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Friend Class ctlButton
    Inherits System.Windows.Forms.Button

    Private m_Description As String = ""
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property

    Enum ButtonStyles As Integer
        Normal
        Menu
        Flat
        BannerLeft
        BannerCenter
        BannerRight
    End Enum
    Private m_Style As ButtonStyles = ButtonStyles.Normal
    ''' <summary>
    ''' Setting the style reapplies the look through StyleChange at once. Assigning Style after
    ''' colors, alignment, font or cursor overwrites whatever that style sets.
    ''' </summary>
    Public Property Style() As ButtonStyles
        Get
            Return m_Style
        End Get
        Set(ByVal value As ButtonStyles)
            m_Style = value
            StyleChange()
        End Set
    End Property
    Private m_Autosize As Boolean

    ''' <summary>
    ''' Pushes the chosen style's look onto the inherited button properties. Normal changes nothing,
    ''' so switching back to Normal keeps whatever a previous style had set.
    ''' </summary>
    Sub StyleChange()
        On Error GoTo ErrorHandler

        Select Case m_Style
            Case ButtonStyles.Normal

            Case ButtonStyles.Menu
                Me.BackColor = Color.Transparent
                Me.FlatAppearance.BorderColor = Color.FromArgb(10, 0, 0, 0)
                Me.FlatAppearance.BorderSize = 0
                Me.FlatStyle = FlatStyle.Flat
                Me.ImageAlign = ContentAlignment.TopLeft
                Me.TextAlign = ContentAlignment.TopCenter
                Me.TextImageRelation = TextImageRelation.ImageBeforeText
                Me.Cursor = Cursors.Hand

            Case ButtonStyles.Flat
                Me.FlatAppearance.BorderColor = Color.FromArgb(10, 0, 0, 0)
                Me.FlatAppearance.BorderSize = 0
                Me.FlatStyle = FlatStyle.Flat
                Me.ImageAlign = ContentAlignment.MiddleLeft
                Me.TextAlign = ContentAlignment.MiddleLeft
                Me.TextImageRelation = TextImageRelation.ImageBeforeText
                Me.Cursor = Cursors.Hand

            Case ButtonStyles.BannerLeft, ButtonStyles.BannerCenter, ButtonStyles.BannerRight
                Me.BackColor = Color.Transparent
                Me.FlatAppearance.BorderSize = 0
                ' Banner hover and press tints are low-alpha overlays at alpha 20 of 255. Press
                ' lightens and hover darkens whatever shows through the transparent background.
                Me.FlatAppearance.MouseDownBackColor = Color.FromArgb(20, 255, 255, 255)
                Me.FlatAppearance.MouseOverBackColor = Color.FromArgb(20, 0, 0, 0)
                Me.FlatStyle = FlatStyle.Flat
                Me.Font = New Font("Segoe UI", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                Me.ForeColor = Color.White
                Me.ImageAlign = ContentAlignment.MiddleLeft
                Me.TextAlign = ContentAlignment.MiddleLeft
                Me.TextImageRelation = TextImageRelation.ImageBeforeText
                Me.Cursor = Cursors.Hand
        End Select

        Exit Sub

' A failure is reported through DealError, and Resume Next carries on with the next property
' assignment. One rejected setting therefore does not stop the rest.
ErrorHandler:
        Call DealError(Err.Description + " @ ctlButton.StyleChange")
        Resume Next
    End Sub

    ''' <summary>
    ''' Menu, Banner and Flat styles draw their image and text at fixed offsets. TextAlign,
    ''' ImageAlign and TextImageRelation set in StyleChange have no effect on them; only Normal
    ''' falls through to base button painting.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        On Error GoTo ErrorHandler

        Dim g As Graphics = e.Graphics

        Select Case m_Style
            Case ButtonStyles.Menu
                Me.OnPaintBackground(e)
                Dim brBack As New SolidBrush(Me.BackColor)
                g.FillRectangle(brBack, New Rectangle(0, 0, Me.Width, Me.Height))
                brBack.Dispose()
                If Me.Image IsNot Nothing Then
                    ' The image is scaled to 32 by 32 at (5, 10), the title is drawn at x 44 and a
                    ' separator at y 30. Description wraps inside the rectangle from y 34 to the
                    ' bottom edge.
                    g.DrawImage(Me.Image, 5, 10, 32, 32)
                End If
                g.DrawString(Me.Text, Me.Font, Brushes.Navy, 44, 10)
                g.DrawLine(Pens.LightGray, 46, 30, Me.Width - 6, 30)
                ' The 7-point description font is created on every paint and disposed straight
                ' after drawing, so repeated repaints do not pile up font handles.
                Dim fntDescription As New Font(Me.Font.FontFamily, 7, FontStyle.Regular)
                g.DrawString(Description, fntDescription, Brushes.DimGray, New Rectangle(44, 34, Me.Width - 50, Me.Height - 34))
                fntDescription.Dispose()

            Case ButtonStyles.BannerLeft, ButtonStyles.BannerCenter, ButtonStyles.BannerRight
                MyBase.OnPaintBackground(e)
                If Me.Image IsNot Nothing Then
                    ' Image and text sit on a 16-pixel band centred vertically. For a
                    ' 30-pixel-high button, 30 / 2 - 8 gives y 7.
                    g.DrawImage(Me.Image, 3, CInt(Me.Height / 2 - 8), 16, 16)
                End If
                g.DrawString(Me.Text, Me.Font, Brushes.White, 20, CInt(Me.Height / 2 - 8))

            Case ButtonStyles.Flat
                MyBase.OnPaintBackground(e)
                If Me.Image IsNot Nothing Then
                    ' Buttons 20 pixels high or less show only the image's top-left 16 by 16
                    ' pixels, unscaled, at (2, 2). Taller ones draw the whole image at its own
                    ' size from the centred y.
                    If Me.Height <= 20 Then
                        g.DrawImageUnscaledAndClipped(Me.Image, New Rectangle(2, 2, 16, 16))
                    Else
                        g.DrawImage(Me.Image, 2, CInt(Me.Height / 2 - 8))
                    End If
                End If
                g.DrawString(Me.Text, Me.Font, Brushes.Black, 20, CInt(Me.Height / 2 - 8))

            Case Else
                MyBase.OnPaint(e)
        End Select

        Exit Sub

ErrorHandler:
        ' As in StyleChange, errors are logged and Resume Next continues painting with the
        ' following statement.
        Call DealError(Err.Description + " @ ctlButton_OnPaint")
        Resume Next
    End Sub
End Class
