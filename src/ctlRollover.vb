Option Strict Off
Option Explicit On

Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Friend Class ctlRollover
    Inherits PictureBox

    ''' <summary>
    ''' Base name of the image set. SetPicture appends "Enabled", "Disabled", "Hover" or "Click" to
    ''' it to build the resource name.
    ''' </summary>
    Private m_RolloverImage As String = ""

    Public Property RolloverImage() As String
        Get
            ' *********************************************************************************
            '   Description:  This property procedure is used to get the image of the given
            '                 UserControl.
            '
            '   Parameters:   None.
            '   Returns:      The image name.
            ' *********************************************************************************
            RolloverImage = m_RolloverImage
        End Get
        Set(ByVal strNewImage As String)
            ' *********************************************************************************
            '   Description:  This property procedure is used to assign the image to the given
            '                 UserControl.
            '
            '   Parameters:   New Image (ByVal string)
            '   Returns:      Nothing.
            ' *********************************************************************************

            m_RolloverImage = strNewImage
            ' The new set shows at once for the current enabled state, so this may be set before
            ' or after Enabled.
            SetPicture(IIf(Enabled, "Enabled", "Disabled"))
        End Set
    End Property

    Private Sub ctlRollover_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        '*****************************************************************
        'Description:
        '   Enable or disable the user control (user choice)
        '
        'Parameters:
        '  N/A
        'Returns:
        '  N/A
        '*****************************************************************

        SetPicture(IIf(Enabled, "Enabled", "Disabled"))
    End Sub

    Private Sub ctlRollover_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        '*****************************************************************
        'Description:
        '   Mouse is down.
        '
        'Parameters:
        '  sender (Object)
        '   e (MouseEventArgs)
        'Returns:
        '  N/A
        '*****************************************************************

        On Error GoTo ErrHandler

        ' A disabled control ignores presses and hovering, so its Disabled picture stays.
        If Not Enabled Then Exit Sub

        SetPicture("Click")

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ ctlRollover_MouseDown")
        ' Resume Next carries on after the failing statement, so the error is reported through
        ' DealError and the rest of the handler still runs.
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        '*****************************************************************
        'Description:
        '   Mouse entered the control.
        '
        'Parameters:
        '   Nothing
        'Returns:
        '   Nothing
        '*****************************************************************

        On Error GoTo ErrHandler

        If Not Enabled Then Exit Sub

        SetPicture("Hover")

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ ctlRollover_MouseEnter")
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        '*****************************************************************
        'Description:
        '   Mouse Left the control.
        '
        'Parameters:
        '   Nothing
        'Returns:
        '   Nothing
        '*****************************************************************

        On Error GoTo ErrHandler

        SetPicture(IIf(Enabled, "Enabled", "Disabled"))

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ ctlRollover_MouseLeave")
        Resume Next
    End Sub

    Private Sub ctlRollover_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        '*****************************************************************
        'Description:
        '   Mouse is up.
        '
        'Parameters:
        '  sender (Object)
        '   e (MouseEventArgs)
        'Returns:
        '  N/A
        '*****************************************************************

        On Error GoTo ErrHandler

        ' After a release the hover image returns, not the plain one. MouseLeave later restores
        ' the enabled picture.
        SetPicture(IIf(Enabled, "Hover", "Disabled"))

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ ctlRollover_MouseUp")
        Resume Next
    End Sub

    ''' <summary>
    ''' Fallback order: Click falls back to Hover, then to Enabled. Hover and Disabled fall back to
    ''' Enabled. If Enabled is missing too, Image becomes Nothing.
    ''' </summary>
    Private Sub SetPicture(ByVal sText As String)
        '*****************************************************************
        'Description:
        '   Displays Picturebox image picture.
        '
        'Parameters:
        '  sText  (String)
        'Returns:
        '  N/A
        '*****************************************************************

        On Error GoTo ErrHandler

        ' With RolloverImage "Save" and sText "Hover", the lookup is "SaveHover".
        Dim oBut As Image = Resources.GetPicture(m_RolloverImage & sText)

        If oBut Is Nothing Then
            ' UCase makes the state match case-insensitive.
            Select Case UCase(sText)
                Case "CLICK"
                    oBut = Resources.GetPicture(m_RolloverImage & "Hover")

                Case "HOVER"
                    oBut = Resources.GetPicture(m_RolloverImage & "Enabled")
            End Select
        End If

        If oBut Is Nothing Then oBut = Resources.GetPicture(m_RolloverImage & "Enabled")
        Image = oBut

        Exit Sub
ErrHandler:
        DealError(Err.Description & " @ SetPicture")
        Resume Next
    End Sub

    Public Sub New()
        ' The hand cursor marks the picture as clickable.
        Cursor = Cursors.Hand
    End Sub
End Class
