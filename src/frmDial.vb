''' <summary>
''' A form that shows Dial and Hang-up buttons next to another program's window, and offers phone
''' numbers copied to the clipboard through a tray balloon. MoveWindow places the form over a target
''' window's rectangle and records that rectangle. On each tick, Timer500_Tick hides the form once
''' the cursor leaves or the target changes shape, and opens it when an application-dialing rule
''' matches the window under the cursor. Clipboard text reaches ShowTrayTelNo from WndProc's
''' clipboard-viewer messages or from polling in the timer, and in both cases must pass the same
''' length and letter checks. Calls to MoveWindow and SendMute from other threads are replayed on
''' the UI thread.
''' </summary>
Public Class frmDial

    Public Sub MoveWindow(ByVal hWnd As IntPtr, ByVal Rect As Rectangle)
        On Error GoTo DealError

        If Me.InvokeRequired Then
            ' BeginInvoke returns at once and replays the call on the UI thread, so a caller on
            ' another thread does not wait for the form to move.
            Me.BeginInvoke(New Delegate_MoveWindow(AddressOf MoveWindow), hWnd, Rect)
            Exit Sub
        End If

        ' A zero handle, or a rectangle whose top or left is exactly 0, hides the form instead of
        ' showing it.
        If hWnd = 0 Or Rect.Top = 0 Or Rect.Left = 0 Then
            HideWindow()
            Exit Sub
        End If

        m_Hwnd = hWnd
        m_Visible = True

        Me.ShowInTaskbar = False
        Me.Show()
        Me.TopMost = True
        ' A 2-pixel margin goes around the target, with 44 more pixels on the right for the
        ' buttons. For a target at (100,200) sized 80x20, the form sits at (98,198) and is 128x24.
        Me.Location = New System.Drawing.Point(Rect.Left - 2, Rect.Top - 2)
        Me.Size = New System.Drawing.Size(Rect.Width + 4 + 44, Rect.Height + 4)
        ' Timer500_Tick compares these recorded values with the target's live rectangle on every
        ' tick.
        m_Top = Rect.Top
        m_Left = Rect.Left
        m_Height = Rect.Height
        m_width = Rect.Width

        If m_Hwnd = -1 Then

            HideWindow()

        Else

            ' Hang-up is enabled only when the device reports a non-empty connection id for "*".
            btnHangup.Enabled = (Len(CType(gDevice, UCClient.Interfaces.IDeviceTelephony).GetConnectionId("*")) > 0)

        End If

    ExitSub:
        Exit Sub

    DealError:
        DealError(Err.Description & " @ frmDial.Show")
        ' Every handler in this class logs through DealError and then resumes at the statement
        ' after the failing one, so later steps still run.
        Resume Next

    End Sub

    Public Sub HideWindow()
        On Error GoTo DealError

        gLastDialWindow = 0
        Me.Hide()
        m_Visible = False

    ExitSub:
        Exit Sub

    DealError:
        DealError(Err.Description & " @ frmDial.HideWindow")
        Resume Next

    End Sub

    Private Sub frmDial_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo DealError

        ' Centres the button vertically. For a form 24 high and a button 20 high, Top becomes 2.
        btnDial.Top = Me.Height / 2 - btnDial.Height / 2
        btnHangup.Top = Me.Height / 2 - btnDial.Height / 2

    ExitSub:
        Exit Sub

    DealError:
        DealError(Err.Description & " @ frmDial.Resize")
        Resume Next

    End Sub

    Private Sub btnDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDial.Click
        On Error GoTo DealError

        Dim s As String
        ' The number dialed is whatever text the target window holds, passed to MakeCall
        ' unchanged.
        s = GetWindowText(m_Hwnd)
        CType(gDevice, UCClient.Interfaces.IDeviceTelephony).MakeCall(s)

    ExitSub:
        Exit Sub

    DealError:
        DealError(Err.Description & " @ frmDial.btnDial_Click")
        Resume Next

    End Sub

    Private Sub btnHangup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHangup.Click
        On Error GoTo DealError

        CType(gDevice, UCClient.Interfaces.IDeviceTelephony).Hangup("*")

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & " @ frmDial.btnHangup_Click")
        Resume Next

    End Sub

    Private Sub Timer500_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer500.Tick
        On Error GoTo DealError

        Dim lHwnd As Integer
        Dim r As Win32.Win32Rect
        ' Static, so the count survives between ticks. It runs 1, 2 and goes back to 0 on every
        ' third tick.
        Static m_timer As Integer

        ' The clipboard viewer chain (SetClipboardViewer, WndProc) needs user32, which this runtime
        ' lacks, so the clipboard is also polled here.
        If ClipDialing Then ClipTimer_Tick_Old()

        ' The handle is of the exact window under the cursor, which may be a child control. Rules
        ' therefore match that window's own program and class.
        lHwnd = WindowFromPoint(System.Windows.Forms.Cursor.Position)

        ' With application dialing on, a rule naming the program and class of the window under the
        ' cursor (as frmDialRec records them) puts the buttons beside that window.
        If Not m_Visible AndAlso IsTrue(xCombinedSettings.Value("User\Dialing\ApplicationOn")) Then
            For Each xRule As UCClient.dbPacket In xCombinedSettings.SubPacket("User\Dialing\ApplicationTextboxes").SubPackets
                ' GetWindowRect must succeed before the form is moved. Every rule that matches
                ' calls MoveWindow, and the loop does not stop at the first match.
                If xRule.Value("Application") = Win32.GetApplication(lHwnd) AndAlso xRule.Value("Form") = Win32.GetClassName(lHwnd) AndAlso GetWindowRect(lHwnd, r) Then MoveWindow(lHwnd, Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom))
            Next
        End If

        m_timer += 1
        If m_timer >= 3 Then
            m_timer = 0
        End If

        If m_Visible Then

            GetWindowRect(m_Hwnd, r)
            ' The form stays up only while the cursor is over the target, this form or one of its
            ' two buttons.
            If lHwnd <> m_Hwnd And lHwnd <> Me.Handle And lHwnd <> btnDial.Handle And lHwnd <> btnHangup.Handle Then

                HideWindow()

                Exit Sub

            End If

            ' Any change in position or size hides the form, even a one-pixel drag of the target.
            If m_Top <> r.Top Or m_Left <> r.Left Or m_Height <> r.Bottom - r.Top Or m_width <> r.Right - r.Left Then

                HideWindow()

            Else

                btnHangup.Enabled = (Len(CType(gDevice, UCClient.Interfaces.IDeviceTelephony).GetConnectionId("*")) > 0)

            End If

        End If

ExitSub:

        Exit Sub

DealError:

        DealError(Err.Description & " @ frmDial.Timer500_Tick")
        Resume Next

    End Sub

    ''' <summary>
    ''' The target window beside which the buttons sit. It stays zero until MoveWindow stores a
    ''' handle.
    ''' </summary>
    Private m_Hwnd As IntPtr

    Private m_Top As Integer = 0
    Private m_Left As Integer = 0
    Private m_Height As Integer = 0
    Private m_width As Integer = 0
    Private m_Visible As Boolean = False


    Private Const WM_DRAWCLIPBOARD = &H308
    Private Const WM_CHANGECBCHAIN = &H30D

    ''' <summary>
    ''' The next viewer in the clipboard chain, as returned by SetClipboardViewer. Clipboard
    ''' messages are forwarded to it so the chain stays unbroken.
    ''' </summary>
    Private mNextClipBoardViewerHWnd As IntPtr
    Public Declare Auto Function SendMessage Lib "User32" (ByVal HWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Long


    Public Delegate Sub Delegate_MoveWindow(ByVal hWnd As IntPtr, ByVal Rect As Rectangle)
    Public Delegate Sub Delegate_SendMute()

    Public Sub SendMute()
        On Error GoTo DealError

        If Me.InvokeRequired Then
            Me.BeginInvoke(New Delegate_SendMute(AddressOf SendMute))
            Exit Sub
        End If

        ' Sends a mute app-command to whichever window is in the foreground, with this form's
        ' handle as the sender.
        SendMessageW(GetForegroundWindow, FenviLor.WM_APPCOMMAND, gfrmDial.Handle, FenviLor.APPCOMMAND_VOLUME_MUTE)

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & " @ frmDial.SendMute")
        Resume Next

    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        On Error GoTo DealError

        ' The first WM_DRAWCLIPBOARD only sets this flag. Every later one runs ClipboardCheck
        ' while ClipDialing is on.
        Static bLocked As Boolean = False

        Select Case m.Msg
            Case WM_DRAWCLIPBOARD
                If bLocked Then
                    If ClipDialing Then

                        ClipboardCheck()

                    End If
                Else
                    bLocked = True
                End If


                'Code to pass on message 
                SendMessage(mNextClipBoardViewerHWnd, m.Msg, m.WParam, m.LParam)
            Case WM_CHANGECBCHAIN
                ' If the viewer leaving the chain is our next one, link to its successor instead.
                ' Otherwise pass the notice down the chain.
                If m.WParam = mNextClipBoardViewerHWnd Then mNextClipBoardViewerHWnd = m.LParam Else SendMessage(mNextClipBoardViewerHWnd, m.Msg, m.WParam, m.LParam)
        End Select


        ' Base handling runs for every message, the clipboard messages included.
        MyBase.WndProc(m)

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & " @ frmDial.WndProc")
        Resume Next

    End Sub

    Private Sub ClipboardCheck()
        On Error GoTo DealError

        Dim Buf As String
        Dim i As Integer

        If My.Computer.Clipboard.ContainsText() Then

            On Error Resume Next
            Buf = My.Computer.Clipboard.GetText()
            On Error GoTo DealError
            If Len(Buf & "") = 0 Then
                gLastClipText = ""
                Exit Sub
            End If

            ' Text longer than 50 characters is not treated as a number.
            If Len(Buf) > 50 Then
                gLastClipText = ""
                Exit Sub
            End If

            'Exit the function if clipboard contains string
            For i = 1 To Len(Buf)
                ' The comparison is textual, so a letter in either case rejects the text, while
                ' digits, spaces and punctuation pass.
                If InStr("abcdefghijklmnopqrstuvwxyz", Mid(Buf, i, 1), CompareMethod.Text) > 0 Then
                    gLastClipText = ""
                    Exit Sub
                End If
            Next
            ' Only the first line of multi-line text is kept.
            If InStr(Buf, vbCr) Then Buf = Strings.Left(Buf, InStr(Buf, vbCr) - 1)
            '[DE] ---- Remove '[' & ']'
            If Strings.Left(Buf, 1) = "[" And InStr(Buf, "]") > 0 And InStr(Buf, "]") < 6 Then
                Buf = "+" & Replace(Mid(Buf, 2), "]", "")
            End If
            ' DialValidTel returning an empty string means there is nothing to offer.
            Buf = DialValidTel(Buf)
            If Len(Buf) = 0 Then Exit Sub

            ShowTrayTelNo("Clipboard dialing", Buf)

        End If

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & " @ frmDial.ClipTimer")
        Resume Next

    End Sub

    Private Sub ClipTimer_Tick_Old()
        On Error GoTo DealError

        Dim Buf As String
        Dim i As Integer

        If My.Computer.Clipboard.ContainsText() Then

            On Error Resume Next
            Buf = My.Computer.Clipboard.GetText()
            On Error GoTo DealError
            If Len(Buf & "") = 0 Then
                gLastClipText = ""
                Exit Sub
            End If

            If Len(Buf) > 50 Then
                gLastClipText = ""
                Exit Sub
            End If

            'Exit the function if clipboard contains string
            For i = 1 To Len(Buf)
                If InStr("abcdefghijklmnopqrstuvwxyz", Mid(Buf, i, 1), CompareMethod.Text) > 0 Then
                    gLastClipText = ""
                    Exit Sub
                End If
            Next
            ' Polling sees the same text on every tick, so text equal to the last one seen is
            ' skipped and each new text is offered once. Unlike ClipboardCheck, the bracket prefix
            ' is not rewritten here.
            If gLastClipText = Buf Then Exit Sub
            ' While gLastClipText still holds "@@@", the first text seen is only recorded and not
            ' offered.
            If gLastClipText = "@@@" Then 'To cater for start-up
                gLastClipText = Buf
            Else
                gLastClipText = Buf

                If InStr(Buf, vbCr) Then Buf = Strings.Left(Buf, InStr(Buf, vbCr) - 1)
                Buf = DialValidTel(Buf)
                If Len(Buf) = 0 Then Exit Sub

                ShowTrayTelNo("Clipboard dialing", Buf)

            End If

        End If

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & " @ frmDial.ClipTimer_Tick")
        Resume Next

    End Sub

    Private Sub ShowTrayTelNo(ByVal sCaption As String, ByVal sText As String)
        On Error GoTo DealError

        ' The balloon's timeout is 5000 ms, and its captions pass through QT before display.
        gTrayMenu.TrayIcon.ShowBalloonTip(5000, QT(sCaption, False, "", ""), vbCrLf & QT("Click here to dial:", False, "", "") & " " & sText & "       ", ToolTipIcon.None)
        ' The icon's Tag keeps the number, for example "Dial(+49301234)", after the balloon
        ' closes.
        gTrayMenu.TrayIcon.Tag = "Dial(" & sText & ")"

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & "  @  modDialing.ShowTrayTelNo")
        Resume Next

    End Sub

    Public Sub New()
        On Error GoTo DealError

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        mNextClipBoardViewerHWnd = SetClipboardViewer(Me.Handle)
        ' What is on the clipboard at the start is not offered (as WndProc swallows the first message).
        gLastClipText = My.Computer.Clipboard.GetText()

ExitSub:
        Exit Sub

DealError:
        DealError(Err.Description & "  @  modDialing.New")
        Resume Next

    End Sub

End Class
