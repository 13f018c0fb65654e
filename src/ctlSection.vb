Imports System.Windows.Forms

Public Class ctlSection

    Private m_Picture As String
    ''' <summary>
    ''' Used by Add's sizing and by the expand animation. There, 16 - 9 gives the same 7-pixel
    ''' margin that RedrawSize adds.
    ''' </summary>
    Const ADDHEIGHT = 16

    Public Overrides Property Text() As String
        Get
            ' *******************************************************************
            '   Purpose : Gets the section label
            '
            '   Parameters: N/A
            '   Returns: The label's text
            ' *******************************************************************
            Text = Label.Text
        End Get
        Set(ByVal newText As String)
            ' *******************************************************************
            '   Purpose : Sets the section label
            '
            '   Parameters: the label's text
            '   Returns: N/A
            ' *******************************************************************
            Label.Text = newText
        End Set
    End Property

    Public Overrides Property RightToLeft() As System.Windows.Forms.RightToLeft
        Get
            ' *******************************************************************
            '   Purpose : Gets the control's right to left property
            '
            '   Parameters: N/A
            '   Returns: The control's RightToLeft value
            ' *******************************************************************
            RightToLeft = MyBase.RightToLeft
        End Get
        Set(ByVal newRightToLeft As System.Windows.Forms.RightToLeft)
            ' *******************************************************************
            '   Purpose : Sets the control's RTL property
            '
            '   Parameters: The new RightToLeft value
            '   Returns: N/A
            ' *******************************************************************
            MyBase.RightToLeft = newRightToLeft
            ' Mirrors Label and Pic inside the header: new Left = Panel.Width - (Left + Width).
            ' Pic at 4 with width 24 in a 164-wide header moves to 136. Positions are taken from
            ' where they stand now, and No leaves them where they are.
            If newRightToLeft = Windows.Forms.RightToLeft.Yes Then
                Label.Left = Panel.Width - (Label.Left + Label.Width)
                Label.RightToLeft = newRightToLeft

                Pic.Left = Panel.Width - (Pic.Left + Pic.Width)
                ' Anchoring Pic to the right keeps it on the right edge when the header resizes.
                ' Label keeps its anchor.
                Pic.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            End If
        End Set
    End Property

    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            ' *******************************************************************
            '   Purpose : Gets or sets the control's Backcolor
            '
            '   Parameters: N/A
            '   Returns: The BackColor
            ' *******************************************************************

            BackColor = MyBase.BackColor
        End Get
        Set(ByVal newBackColor As System.Drawing.Color)
            ' *******************************************************************
            '   Purpose : Gets or sets the control's Backcolor
            '
            '   Parameters: The new BackColor
            '   Returns: N/A
            ' *******************************************************************
            MyBase.BackColor = newBackColor
            ' The 3-pixel edge pictures show their BackColor around the image, so they follow the
            ' section's colour.
            picL.BackColor = newBackColor
            picR.BackColor = newBackColor

        End Set
    End Property

    Public Property PictureName() As String
        Get
            ' *******************************************************************
            '   Purpose :Gets the section's picture name
            '
            '   Parameters: N/A
            '   Returns: The picture name
            ' *******************************************************************
            PictureName = m_Picture
        End Get
        Set(ByVal newPicture As String)
            ' *******************************************************************
            '   Purpose : Sets the section's picture
            '
            '   Parameters: N/A
            '   Returns: N/A
            ' *******************************************************************
            m_Picture = newPicture
            ' This name is also the default item icon in Add.
            Pic.Image = Resources.GetPicture(newPicture)
        End Set
    End Property

    Public Sub Clear()
        ' *******************************************************************
        '   Purpose : Empty the section -> used to reload the items when changeing user
        '
        '   Parameters: N/A
        '   Returns: N/A
        ' *******************************************************************
        ' The removed items are disposed, which frees their window handles.
        For Each ctl As Control In New ArrayList(ItemPanel.Controls)
            ctl.Dispose()
        Next
        ItemPanel.Controls.Clear()
        ' With no items the height drops to header + 7.
        RedrawSize()
    End Sub

    Public Sub Add(ByVal sId As String, ByVal sText As String, Optional ByVal bTop As Boolean = False)
        ' *******************************************************************
        '   Purpose : Add an item to the section
        '
        '   Parameters: sId - the id of the item
        '               sText - the item's label
        '   Returns: N/A
        ' *******************************************************************
        Dim ctl = New ctlItem

        ' FirstItem is reached through the type, so it is set by the first item added to any
        ' section and left alone afterwards.
        If ctlItem.FirstItem Is Nothing Then
            ctlItem.FirstItem = ctl
        End If

        ctl.Dock = DockStyle.Top

        ctl.Text = QT(sText, False, "", "")
        ctl.Tag = sId
        ctl.RightToLeft = RightToLeft
        ctl.ForeColor = Color.Black

        ' For an "INTEGRATION24" section and ids longer than 6 characters, the icon comes from the
        ' id from its 5th character on: "ABCD1234" gives "\Accounts\1234\Icon16". The section
        ' picture is used when that lookup returns Nothing.
        If UCase(m_Picture) = "INTEGRATION24" And Len(sId) > 6 Then
            ctl.Pic.Image = Resources.GetPicture("\Accounts\" & Mid(sId, 5) & "\Icon16")
            If ctl.Pic.Image Is Nothing Then ctl.PictureName = m_Picture
        Else
            ' With no section picture, the icon is the id up to its first ":" plus "16", so
            ' "mail:42" gives "mail16". Appending ":" guarantees InStr finds one, so an id without
            ' a colon is used whole.
            ctl.PictureName = IIf(Len(m_Picture) > 0, m_Picture, Microsoft.VisualBasic.Left(sId, InStr(sId & ":", ":") - 1) & "16")
        End If

        ItemPanel.Controls.Add(ctl)

        ' Top-docked controls stack by z-order. SendToBack puts the item above the others,
        ' BringToFront below them.
        If bTop Then
            ctl.SendToBack()
        Else
            ctl.BringToFront()
        End If

        ' Assumes 23-pixel rows: 3 items give 4 * 23 + 16 = 108. With the 32-pixel header this
        ' equals RedrawSize's 32 + 3 * 23 + 7. A section collapsed by a header click opens again
        ' to show the new item.
        ItemPanel.Visible = True
        Me.Height = (ItemPanel.Controls.Count + 1) * 23 + ADDHEIGHT
    End Sub

    Public Sub Add(ByVal s As ctlSection)
        ' *******************************************************************
        '   Purpose : Add another ctlSection item to the section
        '
        '   Parameters: s - the section to add
        '   Returns: N/A
        ' *******************************************************************
        s.Dock = DockStyle.Top
        ItemPanel.Controls.Add(s)
        s.BringToFront()
        RedrawSize()
    End Sub

    ''' <summary>
    ''' Height is header plus visible children plus 7. Hidden children take no room.
    ''' </summary>
    Public Sub RedrawSize()
        ' *******************************************************************
        '   Purpose : Redraws the size
        '
        '   Parameters: N/A
        '   Returns: N/A
        ' *******************************************************************
        Dim lHeight As Integer

        On Error GoTo ErrHandler

        With ItemPanel
            For Each Control As Control In .Controls
                lHeight += IIf(Control.Visible, Control.Height, 0)
            Next
        End With
        Me.Height = Panel.Height + lHeight + 7
        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  ctlSection.RedrawSize")
        Resume Next
    End Sub

    ''' <summary>
    ''' Toggles the section. It counts as collapsed only when its height is exactly header + 6 (38
    ''' with a 32-pixel header). Any other height collapses it.
    ''' </summary>
    Sub Panel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Panel.Click, Label.Click, Pic.Click
        ' *******************************************************************
        '   Purpose : Use the Panel click event to minimize or maximize the section
        '
        '   Parameters: sender -
        '               e - 
        '   Returns: N/A
        ' *******************************************************************
        On Error GoTo ErrHandler

        Dim lHeight As Integer
        Dim OldTimer As Date

        OldTimer = Date.Now

        Dim dMaxHeight As Integer = Me.Height

        Dim bExpand = Me.Height = (Panel.Height + 6)
        If bExpand Then
            ItemPanel.Visible = True

            With ItemPanel
                ' Unlike RedrawSize, hidden children are counted here too.
                For Each Control As Control In .Controls
                    lHeight += Control.Height
                Next
            End With
            lHeight += Panel.Height
            For iHeight As Integer = dMaxHeight To lHeight
                Dim NewTimer As Date
                Dim TimeElapse As Single

                NewTimer = Date.Now
                ' Milliseconds is only the millisecond part of the interval (0 to 999), so a gap
                ' of over a second adds only its remainder.
                TimeElapse = NewTimer.Subtract(OldTimer).Milliseconds
                OldTimer = Date.Now

                ' Changing iHeight inside the loop advances it by the elapsed milliseconds plus
                ' the loop's own step of 1, so slower passes take bigger steps.
                iHeight += TimeElapse
                ' Min(iHeight, lHeight) + 16 - 9 ends at header + children + 7, the same height
                ' RedrawSize gives.
                Me.Height = Math.Min(iHeight, lHeight) + ADDHEIGHT - 9
            Next
        Else
            lHeight = Panel.Height + 6
            ' Counts down to header + 6, the height the expand test looks for.
            For iHeight As Integer = Me.Height To lHeight Step -1
                Dim NewTimer As Date
                Dim TimeElapse As Single

                NewTimer = Date.Now
                TimeElapse = NewTimer.Subtract(OldTimer).Milliseconds
                OldTimer = Date.Now

                iHeight -= TimeElapse
                Me.Height = Math.Max(iHeight, lHeight)
            Next
            ' Items are hidden only after the height has shrunk.
            ItemPanel.Visible = False
        End If

        Exit Sub
ErrHandler:
        DealError(Err.Description & "  @  ctlSection.Panel_Click")
        Resume Next
    End Sub


    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        picL.Image = GetBrandingImage("SectionL")
        ' Branding images replace the designer defaults.
        picR.Image = GetBrandingImage("SectionR")
        Panel.BackgroundImage = GetBrandingImage("Section")

        Me.ForeColor = GetBrandingColor("ConfigSectionTextColor", Me.ForeColor)

    End Sub

End Class
