Public Class frmOuter
    Public ChildForm As Form
    Public Index As Integer

    Public Resizeable As Boolean = False
    Private m_Name As String = "Slider"
    Private m_Bitmap As Bitmap = Nothing
    Private picTL As Bitmap
    Private picT As Bitmap
    Private picTR As Bitmap
    Private picRT As Bitmap
    Private picR As Bitmap
    Private picBR As Bitmap
    Private picB As Bitmap
    Private picBL As Bitmap
    Private picL As Bitmap
    Private picLT As Bitmap
    Private m_Moving As Boolean = False
    Private m_HasShown As Boolean = False
    Friend m_Visible As Boolean = True
    Protected Overloads Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            On Error GoTo ErrorHandler
            Dim cp As CreateParams = MyBase.CreateParams

            ' This is the key to transparency, I haven't been able to find an equivalent
            ' trick to cause .NET controls to be transparent....
            ' WS_EX_LAYERED
            cp.ExStyle = cp.ExStyle Or &H80000
            Return cp
ErrorHandler:
            Common.DealError(Err.Description & " @ frmOuter.CreateParams")
            Resume Next
        End Get
    End Property

    ''' <summary>
    ''' Copies the child's size, limits and position onto the border before SetBitmap, because the
    ''' border bitmap is built at Me.Width by Me.Height. The grip and the event handlers go onto the
    ''' child form.
    ''' </summary>
    Public Sub Initialize(ByVal _ChildForm As Form, ByVal sImage As String, ByVal bResizeable As Boolean)
        On Error GoTo ErrorHandler
        ' Set the image
        ' This function is called instead of passing an image directly because
        ' bmps don't support transparency whereas PNGs do, but don't paint correctly
        ' on non-XP systems.

        ' And what's really freaky is that you make these images in (say) Photoshop
        ' and take them into Paint or (say) Photoshop Elements and resave them
        ' and a couple work.  You truly can drive yourself nuts trying to take them
        ' apart to see how they work.
        Dim picGrip As New Label()

        ChildForm = _ChildForm
        Resizeable = bResizeable
        m_Name = sImage
        ' An empty image name falls back to the "Slider" images.
        If Len(m_Name) = 0 Then m_Name = "Slider"
        Me.Size = _ChildForm.Size
        MinimumSize = _ChildForm.MinimumSize
        MaximumSize = _ChildForm.MaximumSize
        ' Setting Location raises Form_LocationChanged, but m_Moving is still False here, so the
        ' child is not moved or focused during setup.
        Location = _ChildForm.Location
        Call SetBitmap()

        ' add something so we can resize the form
        picGrip.AutoSize = False
        ' The grip is parented to the child and anchored to its bottom-right corner, so it stays
        ' in that corner as the child resizes. Pressing it resizes the border, and Form_Resize
        ' passes the new size on to the child.
        picGrip.Image = GetBrandingImage(sImage & "Grip")
        If Not picGrip.Image Is Nothing Then
            picGrip.Size = picGrip.Image.Size
            picGrip.Parent = _ChildForm
            picGrip.Location = New Point(Me.Width - picGrip.Image.Width, Me.Height - picGrip.Image.Height)
            picGrip.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
            picGrip.Cursor = Cursors.SizeNWSE
            picGrip.Visible = True
            picGrip.BringToFront()
            AddHandler picGrip.MouseDown, AddressOf Me.SideBR_MouseDown
        End If

        ' Add events to synchronise with the child form
        AddHandler _ChildForm.FormClosed, AddressOf ChildForm_FormClosed
        AddHandler _ChildForm.LocationChanged, AddressOf ChildForm_LocationChanged

        ' Set last, so that only location changes after setup drag the child along.
        m_Moving = True
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  frmOuter.Initialize")
        Resume Next
    End Sub

    Public Sub Initialize(ByVal _ChildForm As Form, ByVal iImage As Bitmap, ByVal bResizeable As Boolean)
        On Error GoTo ErrorHandler
        ' Set the image
        ' This function is called instead of passing an image directly because
        ' bmps don't support transparency whereas PNGs do, but don't paint correctly
        ' on non-XP systems.

        ' And what's really freaky is that you make these images in (say) Photoshop
        ' and take them into Paint or (say) Photoshop Elements and resave them
        ' and a couple work.  You truly can drive yourself nuts trying to take them
        ' apart to see how they work.
        Dim picGrip As New Label()

        ChildForm = _ChildForm
        Resizeable = bResizeable
        ' When bResizeable is True, PrepareBitmap replaces this image with one built from the
        ' m_Name pieces, which are still "Slider" unless the string overload set them.
        m_Bitmap = iImage
        Me.Size = _ChildForm.Size
        MinimumSize = _ChildForm.MinimumSize
        MaximumSize = _ChildForm.MaximumSize
        Location = _ChildForm.Location
        Call SetBitmap()

        ' add something so we can resize the form
        picGrip.AutoSize = False
        picGrip.Image = GetBrandingImage(m_Name & "Grip")
        If Not picGrip.Image Is Nothing Then
            picGrip.Size = picGrip.Image.Size
            picGrip.Parent = _ChildForm
            picGrip.Location = New Point(Me.Width - picGrip.Image.Width, Me.Height - picGrip.Image.Height)
            picGrip.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
            picGrip.Visible = True
            picGrip.BringToFront()
            AddHandler picGrip.MouseDown, AddressOf Me.SideBR_MouseDown
        End If

        ' Add events to synchronise with the child form
        AddHandler _ChildForm.FormClosed, AddressOf ChildForm_FormClosed
        AddHandler _ChildForm.LocationChanged, AddressOf ChildForm_LocationChanged

        m_Moving = True
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & "  @  frmOuter.Initialize2")
        Resume Next
    End Sub

    Private Sub ChildForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        On Error GoTo ErrorHandler
        ' Me.Close raises frmOuter_FormClosed, which closes the child again. This per-instance
        ' flag makes the second call return at once.
        Static bHere As Boolean = False
        If bHere = True Then Exit Sub
        bHere = True
        Me.Close()
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.ChildForm_FormClosed")
        Resume Next
    End Sub

    Public Sub ChildForm_LocationChanged(ByVal sender As Object, ByVal e As EventArgs)
        On Error GoTo ErrorHandler
        ' The border hides while the child is maximised or minimised. Setting m_HasShown makes it
        ' reappear once the child is back to Normal.
        Select Case Me.ChildForm.WindowState
            Case FormWindowState.Maximized, FormWindowState.Minimized
                Me.Visible = False
                m_HasShown = True
                Exit Sub

            Case FormWindowState.Normal
                Me.Visible = m_HasShown

        End Select

        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.ChildForm_LocationChanged")
        Resume Next
    End Sub

    Private Sub SideBR_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        On Error GoTo ErrorHandler
        ' Capture is released so that Windows runs its own sizing loop, as if the bottom-right
        ' frame of the border had been grabbed.
        Win32.ReleaseCapture()
        Win32.PostMessage(Me.Handle, Win32.WM_NCLBUTTONDOWN, Win32.HT_BOTTOMRIGHT, 0)
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.SideBR_MouseDown")
        Resume Next
    End Sub

    Private Sub frmOuter_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error GoTo ErrorHandler
        ' Together with the guard in ChildForm_FormClosed, closing either window closes both.
        Me.ChildForm.Close()
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.Form_FormClose")
        Resume Next
    End Sub

    Public Sub Form_LocationChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LocationChanged
        On Error GoTo ErrorHandler
        If m_Moving = False Then Exit Sub
        ChildForm.Location = Me.Location
        ChildForm.Focus()
        m_HasShown = True
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.Form_LocationChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Redraws the layered window from m_Bitmap and also sets its size and position to the
    ''' bitmap's.
    ''' </summary>
    Public Sub SetBitmap()
        On Error GoTo ErrorHandler
        ' Guards against re-entry, for example when PrepareBitmap changes MinimumSize, which can
        ' raise Resize and call this again.
        Static bHere As Boolean
        If bHere = True Then Exit Sub
        bHere = True

        ' According to Microsoft Q265202, when setting windows to be transparent
        ' you can no longer set the Opacity . This is way cool if you need it, / it's
        ' handy in our case.  But for the time being I've taken it out because
        ' I haven't found a way yet to give the Opacity value from the main form
        ' out to the borders.

        Dim screenDC As IntPtr = Win32.GetDC(IntPtr.Zero)
        Dim memDC As IntPtr = Win32.CreateCompatibleDC(screenDC)
        Dim hBitmap As IntPtr = IntPtr.Zero
        Dim hOldBitmap As IntPtr = IntPtr.Zero
        Dim bf As Win32.BLENDFUNCTION

        If Resizeable = True Then
            Me.PrepareBitmap()
        Else
            If m_Bitmap Is Nothing Then m_Bitmap = GetBrandingImage(m_Name)
        End If

        If Not m_Bitmap Is Nothing Then
            ' A fully transparent background keeps the per-pixel alpha, so clear parts of the
            ' image stay see-through.
            hBitmap = m_Bitmap.GetHbitmap(Color.FromArgb(0))
            hOldBitmap = Win32.SelectObject(memDC, hBitmap)

            Dim sizeBitmap As Win32.Size = New Win32.Size(m_Bitmap.Width, m_Bitmap.Height)
            Dim pointSource As Win32.Point = New Win32.Point(0, 0)
            Dim topPos As Win32.Point = New Win32.Point(Me.Left, Me.Top)

            bf = New Win32.BLENDFUNCTION()
            bf.BlendOp = Win32.AC_SRC_OVER
            bf.BlendFlags = 0
            ' Opacity 1.0 gives 255. Opacity 0.5 gives 127.5, which CType rounds to 128.
            bf.SourceConstantAlpha = CType(Me.Opacity * 255.0, Byte)
            bf.AlphaFormat = Win32.AC_SRC_ALPHA

            ' Requires the WS_EX_LAYERED style set in CreateParams.
            Win32.UpdateLayeredWindow(Handle, screenDC, topPos, sizeBitmap, _
                    memDC, pointSource, 0, bf, Win32.ULW_ALPHA)

            If hBitmap <> IntPtr.Zero Then
                ' The old bitmap is selected back first, because a bitmap still selected into a DC
                ' cannot be deleted.
                Win32.SelectObject(memDC, hOldBitmap)
                Win32.DeleteObject(hBitmap)
            End If
        End If
        Win32.ReleaseDC(IntPtr.Zero, screenDC)
        Win32.DeleteDC(memDC)

        bHere = False
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.SetBitmap")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds a border of the form's current size from ten pieces named m_Name plus TL, T, TR, RT,
    ''' R, BR, B, BL, L and LT. The corners and the RT and LT pieces are drawn unscaled, and the
    ''' edges are tiled.
    ''' </summary>
    Public Sub PrepareBitmap()
        On Error GoTo ErrorHandler
        ' This code does the same as above for when we have a resizeable border
        picTL = GetBrandingImage(m_Name & "TL")
        picT = GetBrandingImage(m_Name & "T")
        picTR = GetBrandingImage(m_Name & "TR")
        picRT = GetBrandingImage(m_Name & "RT")
        picR = GetBrandingImage(m_Name & "R")
        picBR = GetBrandingImage(m_Name & "BR")
        picB = GetBrandingImage(m_Name & "B")
        picBL = GetBrandingImage(m_Name & "BL")
        picL = GetBrandingImage(m_Name & "L")
        picLT = GetBrandingImage(m_Name & "LT")

        ' Now stick everything in a bitmap which we can then BitBlt over a form to 
        ' let the Windows paint stuff draw a 32-BPP bitmap for us.
        Dim picOuter As Image = New Bitmap(Me.Width, Me.Height)
        Dim grOuter As Graphics = Graphics.FromImage(picOuter)
        ' Only picL is tested. Without it, m_Bitmap becomes a blank, transparent bitmap of the
        ' form's size.
        If Not picL Is Nothing Then

            ' first fill the middle bit
            grOuter.FillRectangle(Brushes.White, picL.Width, picT.Height, Me.Width - picL.Width - picR.Width + 4, Me.Height - picT.Height - picB.Height + 4)

            ' now add the decorative borders
            grOuter.DrawImageUnscaledAndClipped(picTL, New Rectangle(0, 0, picTL.Width, picTL.Height))
            grOuter.DrawImageUnscaledAndClipped(picTR, New Rectangle(Me.Width - picTR.Width, 0, picTR.Width, picTR.Height))
            grOuter.DrawImageUnscaledAndClipped(picLT, New Rectangle(0, picTL.Height, picLT.Width, picLT.Height))
            grOuter.DrawImageUnscaledAndClipped(picRT, New Rectangle(Me.Width - picRT.Width, picTR.Height, picRT.Width, picRT.Height))
            grOuter.DrawImageUnscaledAndClipped(picBL, New Rectangle(0, Me.Height - picBL.Height, picBL.Width, picBL.Height))
            Dim brT As New TextureBrush(picT)
            grOuter.FillRectangle(brT, picTL.Width, 0, Me.Width - picTR.Width - picTL.Width + 1, picT.Height)
            Dim brL As New TextureBrush(picL)
            grOuter.FillRectangle(brL, 0, picTL.Height + picLT.Height, picL.Width, Me.Height - picTL.Height - picLT.Height - picBL.Height + 1)
            grOuter.DrawImageUnscaledAndClipped(picBR, New Rectangle(Me.Width - picBR.Width, Me.Height - picBR.Height, picBR.Width, picBR.Height))
            ' Texture brushes tile from the coordinate origin. Translating first makes the B and R
            ' tiles start at their own edge.
            grOuter.TranslateTransform(picBL.Width, Me.Height - picB.Height)
            Dim brB As New TextureBrush(picB)
            grOuter.FillRectangle(brB, 0, 0, Me.Width - picBR.Width - picBL.Width, picB.Height)
            ' Undoes the previous translation, so the next one is measured from the bitmap's
            ' corner.
            grOuter.TranslateTransform(-picBL.Width, -(Me.Height - picB.Height))
            grOuter.TranslateTransform(Me.Width - picR.Width, picTR.Height + picRT.Height)
            Dim brR As New TextureBrush(picR)
            grOuter.FillRectangle(brR, 0, 0, picR.Width, Me.Height - picTR.Height - picRT.Height - picBR.Height)
            brT.Dispose()
            brL.Dispose()
            brB.Dispose()
            brR.Dispose()
            ' The border can't shrink below its fixed pieces. For example, with TL and TR each 20
            ' wide, the minimum width is 40.
            Me.MinimumSize = New Size(picTL.Width + picTR.Width, picTL.Height + picLT.Height + picBL.Height)
        End If
        grOuter.Dispose()
        ' The bitmap of the last size goes: the window shows a copy of it (SetBitmap's blit).
        If Not m_Bitmap Is Nothing Then m_Bitmap.Dispose()
        m_Bitmap = picOuter
        Exit Sub

ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.PrepareBitmap")
        Resume Next
    End Sub

    Public Sub Form_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo ErrorHandler
        ' Resize can fire before Initialize has set ChildForm.
        If ChildForm Is Nothing Then Exit Sub
        If Me.WindowState <> FormWindowState.Normal Then Exit Sub
        ' Copy sizes to the other window and redraw borders
        ChildForm.Size = Me.Size
        ' And clip off at the min size
        Me.Size = ChildForm.Size
        SetBitmap()
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.Form_Resize")
        Resume Next
    End Sub

    ' Passing key presses to the parent doesn't seem to work and causes too much trouble,
    ' so they are ignored here.
    Private Sub Form_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        On Error GoTo ErrorHandler
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.KeyPress")
        Resume Next
    End Sub

    Public Sub Form_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler
        ' Capture is released and a caption click is simulated, so Windows drags the border like a
        ' title bar. Form_LocationChanged then moves the child with it.
        BringToFront()
        ' Move this form as if its parent
        Win32.ReleaseCapture()
        Win32.SendMessage(Me.Handle, Win32.WM_NCLBUTTONDOWN, Win32.HT_CAPTION, 0)
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.Form_MouseDown")
        Resume Next
    End Sub

    Private Sub frmOuter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

    End Sub

    Private Sub frmOuter_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' give the focus back to the child form
        On Error GoTo ErrorHandler
        ' Focus is handed back on the timer tick, after this focus change has finished, rather
        ' than inside this handler. The timer's interval is left at its 100 ms default.
        Me.FocusTimer.Enabled = True
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.Form_GotFocus")
        Resume Next
    End Sub
    Private Sub FocusTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusTimer.Tick
        On Error GoTo ErrorHandler
        ChildForm.Focus()
        ' Disabled so the child is refocused once per GotFocus.
        Me.FocusTimer.Enabled = False
        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.FocusTimer_Tick")
        Resume Next
    End Sub

    Private Sub frmOuter_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        On Error GoTo ErrorHandler
        ' While the child is Normal, the border's visibility follows m_Visible. Setting Visible
        ' here raises this event again, which stops once the value no longer changes.
        If Not Me.ChildForm Is Nothing AndAlso Me.ChildForm.WindowState = FormWindowState.Normal Then
            ' Restore the visibility since all (?) the reasons I'm aware of were
            ' because of temporary minimisation.
            Me.Visible = Me.m_Visible
            Exit Sub
        Else
            ' Otherwise we get the borders staying on screen
            ' after the child form is not visible (e.g. being minimised)
            Me.Visible = False

        End If


        Exit Sub
ErrorHandler:
        Common.DealError(Err.Description & " @ frmOuter.FocusTimer_Tick")
        Resume Next
    End Sub
End Class
