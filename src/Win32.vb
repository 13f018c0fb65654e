' Stands in for the Windows API (user32, gdi32, winmm) that the forms call: this runtime has none
' of those libraries. Each member does its job with WinForms' own means over this program's own
' windows (a handle is a Control's Handle). Where WinForms has no means (the wave-out volume, the
' system mute) the member keeps the state it was given and hands it back; the layered-window blit
' shows its bitmap as the window's background (without per-pixel alpha).
Public Class Win32

  Public Structure Win32Rect
    Public Left As Integer
    Public Top As Integer
    Public Right As Integer
    Public Bottom As Integer
  End Structure

  Public Structure Point
    Public x As Integer
    Public y As Integer
    Public Sub New(ByVal x As Integer, ByVal y As Integer)
      Me.x = x
      Me.y = y
    End Sub
  End Structure

  Public Structure Size
    Public cx As Integer
    Public cy As Integer
    Public Sub New(ByVal cx As Integer, ByVal cy As Integer)
      Me.cx = cx
      Me.cy = cy
    End Sub
  End Structure

  Public Structure BLENDFUNCTION
    Public BlendOp As Byte
    Public BlendFlags As Byte
    Public SourceConstantAlpha As Byte
    Public AlphaFormat As Byte
  End Structure

  Public Const AC_SRC_OVER As Byte = 0
  Public Const AC_SRC_ALPHA As Byte = 1
  Public Const ULW_ALPHA As Integer = 2

  Public Const WM_NCLBUTTONDOWN As Integer = &HA1
  Public Const HT_CAPTION As Integer = 2
  Public Const HT_BOTTOMRIGHT As Integer = 17

  Public Const SW_HIDE As Integer = 0
  Public Const SW_SHOWNOACTIVATE As Integer = 4
  Public Const SWP_NOSIZE As Integer = &H1
  Public Const SWP_NOMOVE As Integer = &H2
  Public Const SWP_NOACTIVATE As Integer = &H10
  Public Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

  ' The sound card's wave-out volume (low word left, high word right): full on both channels.
  Private Shared m_WaveVolume As Integer = -1
  ' The system mute that WM_APPCOMMAND/APPCOMMAND_VOLUME_MUTE toggles.
  Friend Shared SystemMuted As Boolean = False
  ' Device contexts handed out, with the object selected into each.
  Private Shared m_DCs As New Dictionary(Of IntPtr, IntPtr)
  Private Shared m_NextDC As Integer = 1
  ' Windows shown without activation, which never become the foreground window.
  Private Shared m_NoActivate As New List(Of IntPtr)

  Private Shared Function FromHandle(ByVal hWnd As IntPtr) As Control
    If hWnd = IntPtr.Zero Then Return Nothing
    Return Control.FromHandle(hWnd)
  End Function

  '--- windows

  Public Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    ' Shows the form without making it the active window (Visible does not activate), or hides it.
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return False
    Dim bWasVisible As Boolean = ctl.Visible
    If nCmdShow = SW_SHOWNOACTIVATE AndAlso Not m_NoActivate.Contains(hWnd) Then m_NoActivate.Add(hWnd)
    ctl.Visible = (nCmdShow <> SW_HIDE)
    Return bWasVisible
  End Function

  Public Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return False
    If TypeOf ctl Is Form AndAlso hWndInsertAfter = HWND_TOPMOST Then CType(ctl, Form).TopMost = True
    If (uFlags And SWP_NOMOVE) = 0 Then ctl.Location = New System.Drawing.Point(X, Y)
    If (uFlags And SWP_NOSIZE) = 0 Then ctl.Size = New System.Drawing.Size(cx, cy)
    Return True
  End Function

  Public Shared Function ReleaseCapture() As Boolean
    For Each f As Form In Application.OpenForms
      ReleaseCaptureOf(f)
    Next
    Return True
  End Function

  Private Shared Sub ReleaseCaptureOf(ByVal ctl As Control)
    If ctl.Capture Then ctl.Capture = False
    For Each c As Control In ctl.Controls
      ReleaseCaptureOf(c)
    Next
  End Sub

  Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ' Only the non-client button-down the forms send is understood: a caption hit drags the form,
    ' a bottom-right hit sizes it, while the left button stays down (the Windows move/size loop).
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing OrElse Msg <> WM_NCLBUTTONDOWN Then Return 0
    Dim ptStart As System.Drawing.Point = Cursor.Position
    Dim rStart As Rectangle = ctl.Bounds
    Do While (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left
      Dim dx As Integer = Cursor.Position.X - ptStart.X
      Dim dy As Integer = Cursor.Position.Y - ptStart.Y
      If wParam = HT_CAPTION Then
        ctl.Location = New System.Drawing.Point(rStart.Left + dx, rStart.Top + dy)
      ElseIf wParam = HT_BOTTOMRIGHT Then
        ctl.Size = New System.Drawing.Size(Math.Max(rStart.Width + dx, 1), Math.Max(rStart.Height + dy, 1))
      End If
      Application.DoEvents()
      System.Threading.Thread.Sleep(10)
    Loop
    Return 0
  End Function

  Public Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return False
    ctl.BeginInvoke(New Func(Of IntPtr, Integer, Integer, Integer, Integer)(AddressOf SendMessage), hWnd, Msg, wParam, lParam)
    Return True
  End Function

  Public Shared Function GetForegroundWindow() As IntPtr
    ' The active form; with no window manager to activate forms (none is active), the form
    ' opened last among the visible ones, leaving out those shown without activation.
    Dim f As Form = Form.ActiveForm
    If f Is Nothing Then
      For Each fOpen As Form In Application.OpenForms
        If fOpen.Visible AndAlso Not m_NoActivate.Contains(fOpen.Handle) Then f = fOpen
      Next
    End If
    If f Is Nothing Then Return IntPtr.Zero
    Return f.Handle
  End Function

  Public Shared Function WindowFromPoint(ByVal pt As System.Drawing.Point) As IntPtr
    ' The innermost visible control under the point, among this program's open forms: top-most
    ' forms first, then the active one, then the most recently opened.
    Dim lForms As New List(Of Form), nTop As Integer = 0
    For Each f As Form In Application.OpenForms
      If f.Visible Then lForms.Insert(If(f.TopMost, 0, nTop), f)
      If f.Visible AndAlso f.TopMost Then nTop += 1
    Next
    If Form.ActiveForm IsNot Nothing AndAlso Not Form.ActiveForm.TopMost AndAlso lForms.Remove(Form.ActiveForm) Then lForms.Insert(nTop, Form.ActiveForm)
    For Each f As Form In lForms
      If f.Bounds.Contains(pt) Then
        Dim ctl As Control = f
        Do
          Dim child As Control = ctl.GetChildAtPoint(ctl.PointToClient(pt), GetChildAtPointSkip.Invisible)
          If child Is Nothing Then Exit Do
          ctl = child
        Loop
        ' A control in the form's transparency key colour is see-through (frmDial's frame).
        If f.TransparencyKey <> Color.Empty AndAlso ctl.BackColor = f.TransparencyKey Then Continue For
        Return ctl.Handle
      End If
    Next
    Return IntPtr.Zero
  End Function

  Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef r As Win32Rect) As Boolean
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return False
    Dim rScreen As Rectangle = ctl.Bounds
    If ctl.Parent IsNot Nothing Then rScreen = ctl.Parent.RectangleToScreen(ctl.Bounds)
    r.Left = rScreen.Left
    r.Top = rScreen.Top
    r.Right = rScreen.Right
    r.Bottom = rScreen.Bottom
    Return True
  End Function

  Public Shared Function GetWindowText(ByVal hWnd As IntPtr) As String
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return ""
    Return ctl.Text
  End Function

  Public Shared Function GetClassName(ByVal hWnd As IntPtr) As String
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return ""
    Return ctl.GetType().FullName
  End Function

  Public Shared Function GetApplication(ByVal hWnd As IntPtr) As String
    ' The program that owns the window: only this program's windows are known.
    If FromHandle(hWnd) Is Nothing Then Return ""
    Return System.IO.Path.GetFileName(Application.ExecutablePath)
  End Function

  Public Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    ' The icons here are managed objects with no native handle to free.
    Return True
  End Function

  '--- sound

  Public Shared Function waveOutGetVolume(ByVal hwo As Integer, ByRef dwVolume As Integer) As Integer
    dwVolume = m_WaveVolume
    Return 0
  End Function

  Public Shared Function waveOutSetVolume(ByVal hwo As Integer, ByVal dwVolume As Integer) As Integer
    m_WaveVolume = dwVolume
    Return 0
  End Function

  '--- layered window: device contexts are handles kept here; the blit places the window and shows
  '    the bitmap selected into the source context

  Public Shared Function GetDC(ByVal hWnd As IntPtr) As IntPtr
    Return CreateCompatibleDC(IntPtr.Zero)
  End Function

  Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    Return If(DeleteDC(hDC), 1, 0)
  End Function

  Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
    SyncLock m_DCs
      Dim h As New IntPtr(m_NextDC)
      m_NextDC += 1
      m_DCs(h) = IntPtr.Zero
      Return h
    End SyncLock
  End Function

  Public Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
    SyncLock m_DCs
      Return m_DCs.Remove(hDC)
    End SyncLock
  End Function

  Public Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
    SyncLock m_DCs
      Dim hOld As IntPtr = IntPtr.Zero
      m_DCs.TryGetValue(hDC, hOld)
      m_DCs(hDC) = hObject
      Return hOld
    End SyncLock
  End Function

  Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    Return True
  End Function

  Public Shared Function UpdateLayeredWindow(ByVal hWnd As IntPtr, ByVal hdcDst As IntPtr, ByRef pptDst As Point, ByRef psize As Size, ByVal hdcSrc As IntPtr, ByRef pptSrc As Point, ByVal crKey As Integer, ByRef pblend As BLENDFUNCTION, ByVal dwFlags As Integer) As Boolean
    Dim ctl As Control = FromHandle(hWnd)
    If ctl Is Nothing Then Return False
    ctl.Bounds = New Rectangle(pptDst.x, pptDst.y, psize.cx, psize.cy)
    Dim hBitmap As IntPtr = IntPtr.Zero
    SyncLock m_DCs
      m_DCs.TryGetValue(hdcSrc, hBitmap)
    End SyncLock
    If hBitmap <> IntPtr.Zero Then ctl.BackgroundImage = Image.FromHbitmap(hBitmap)
    Return True
  End Function

End Class

' The window functions that frmDial and frmDigits call without the class name.
Public Module WindowFunctions

  Public Const WM_APPCOMMAND As Integer = &H319
  ' Already in the lParam form (the command in the high word).
  Public Const APPCOMMAND_VOLUME_MUTE As Integer = 8 << 16

  Public Function GetForegroundWindow() As IntPtr
    Return Win32.GetForegroundWindow()
  End Function

  Public Function WindowFromPoint(ByVal pt As Point) As IntPtr
    Return Win32.WindowFromPoint(pt)
  End Function

  Public Function GetWindowText(ByVal hWnd As IntPtr) As String
    Return Win32.GetWindowText(hWnd)
  End Function

  Public Function GetWindowRect(ByVal hWnd As IntPtr, ByRef r As Win32.Win32Rect) As Boolean
    Return Win32.GetWindowRect(hWnd, r)
  End Function

  Public Function SendMessageW(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As Integer) As IntPtr
    ' The system mute toggle is the only command sent this way; it is kept in Win32.SystemMuted.
    If Msg = WM_APPCOMMAND AndAlso lParam = APPCOMMAND_VOLUME_MUTE Then Win32.SystemMuted = Not Win32.SystemMuted
    Return IntPtr.Zero
  End Function

  ' No window joins a clipboard viewer chain here (frmDial polls the clipboard instead): there is
  ' no next viewer, and leaving the chain always succeeds.
  Public Function SetClipboardViewer(ByVal hWnd As IntPtr) As IntPtr
    Return IntPtr.Zero
  End Function

  Public Function ChangeClipboardChain(ByVal hWnd As IntPtr, ByVal hWndNext As IntPtr) As Boolean
    Return True
  End Function

End Module
