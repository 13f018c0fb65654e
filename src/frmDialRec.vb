''' <summary>
''' Edits one application rule: a dialing text box (AttemptConfigureDial: Type, Application, Form,
''' Textbox) or a recording window/page (AttemptConfigureRec: Type, Application, Form, Title).
''' Type "Windows" rules are detected by dragging the target icon onto the window; "Internet"
''' rules by picking one of the open web pages.
''' </summary>
Public Class frmDialRec

    ''' <summary>
    ''' Stays the result unless OK is pressed, so Cancel or the close box report FAILURE/ABORTED.
    ''' </summary>
    Private m_Result As New UCClient.dbResult("FAILURE", "ABORTED")
    Private m_Rule As UCClient.dbPacket
    ''' <summary>
    ''' The rule value the third box edits: "Textbox" for dialing, "Title" for recording.
    ''' </summary>
    Private m_Field As String = "Textbox"
    Private m_Dragging As Boolean = False

    Public Function AttemptConfigureDial(ByVal sCaption As String, ByVal xRule As UCClient.dbPacket) As UCClient.dbResult
        m_Field = "Textbox"
        Return Edit(IIf(Len(sCaption) = 0, QT("Dialing rule"), sCaption), xRule)
    End Function

    Public Function AttemptConfigureRec(ByVal sCaption As String, ByVal xRule As UCClient.dbPacket) As UCClient.dbResult
        m_Field = "Title"
        Return Edit(IIf(Len(sCaption) = 0, QT("Recording rule"), sCaption), xRule)
    End Function

    Private Function Edit(ByVal sCaption As String, ByVal xRule As UCClient.dbPacket) As UCClient.dbResult
        On Error GoTo ErrorHandler

        FenviLor.Translate(Me)
        Me.Text = sCaption
        m_Rule = xRule
        optInternet.Checked = (UCase(xRule.Value("Type")) = "INTERNET")
        optWindows.Checked = Not optInternet.Checked
        txtApp.Text = xRule.Value("Application")
        txtForm.Text = xRule.Value("Form")
        txtField.Text = xRule.Value(m_Field)
        ShowDialog()
        Return m_Result

ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.Edit")
        Resume Next
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        On Error GoTo ErrorHandler

        Dim xp As UCClient.dbPacket = m_Rule.Clone("")
        xp.Value("Type") = IIf(optWindows.Checked, "Windows", "Internet")
        xp.Value("Application") = txtApp.Text
        xp.Value("Form") = txtForm.Text
        xp.Value(m_Field) = txtField.Text
        m_Result = New UCClient.dbResult("SUCCESS", xp)
        Close()

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.btnOK_Click")
        Resume Next
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub optWindows_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optWindows.CheckedChanged, optInternet.CheckedChanged
        On Error GoTo ErrorHandler

        Dim bWin As Boolean = optWindows.Checked
        picTarget.Visible = bWin
        lblTarget.Visible = bWin
        btnDetect.Visible = Not bWin
        lstPages.Visible = Not bWin
        lblApp.Text = IIf(bWin, QT("Application"), QT("Domain")) & ":"
        lblForm.Text = IIf(bWin, QT("Form"), QT("Page")) & ":"
        lblField.Text = IIf(m_Field = "Title", QT("Title"), QT("Textbox")) & ":"

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.optWindows_CheckedChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Lists the open web pages (URL and title) to pick a domain and page from.
    ''' </summary>
    Private Sub btnDetect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetect.Click
        On Error GoTo ErrorHandler

        lstPages.Items.Clear()
        For Each cIE As SHDocVw.InternetExplorer In New SHDocVw.ShellWindows
            If cIE.Busy Then Continue For
            Dim doc As mshtml.HTMLDocument = TryCast(cIE.Document, mshtml.HTMLDocument)
            If doc Is Nothing Then Continue For
            Dim xItem As New UCClient.dbPacket("Item")
            xItem.ToStringName = "Name"
            xItem.Value("Name") = doc.url & IIf(Len(doc.title) > 0, " (" & doc.title & ")", "")
            xItem.Value("Domain") = doc.location.hostname
            xItem.Value("Page") = doc.location.pathname
            xItem.Value("Title") = doc.title
            lstPages.Items.Add(xItem)
        Next

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.btnDetect_Click")
        Resume Next
    End Sub

    Private Sub lstPages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstPages.SelectedIndexChanged
        On Error GoTo ErrorHandler

        Dim xItem As UCClient.dbPacket = lstPages.SelectedItem
        If xItem Is Nothing Then Exit Sub
        txtApp.Text = xItem.Value("Domain")
        txtForm.Text = xItem.Value("Page")
        If m_Field = "Title" Then txtField.Text = xItem.Value("Title")

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.lstPages_SelectedIndexChanged")
        Resume Next
    End Sub

    Private Sub picTarget_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picTarget.MouseDown
        m_Dragging = True
        picTarget.Cursor = Cursors.Cross
        picTarget.Image = Nothing
    End Sub

    ''' <summary>
    ''' While dragging, the window under the pointer fills the boxes: its program, its class and
    ''' its text (at most 100 characters).
    ''' </summary>
    Private Sub picTarget_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picTarget.MouseMove
        On Error GoTo ErrorHandler

        If Not m_Dragging Then Exit Sub
        Dim hWnd As IntPtr = Win32.WindowFromPoint(Control.MousePosition)
        If hWnd = picTarget.Handle Or hWnd = IntPtr.Zero Then Exit Sub
        txtApp.Text = Win32.GetApplication(hWnd)
        txtForm.Text = Win32.GetClassName(hWnd)
        txtField.Text = Strings.Left(Win32.GetWindowText(hWnd), 100)

        Exit Sub
ErrorHandler:
        DealError(Err.Description & "  @  frmDialRec.picTarget_MouseMove")
        Resume Next
    End Sub

    Private Sub picTarget_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picTarget.MouseUp
        m_Dragging = False
        picTarget.Cursor = Cursors.Default
        picTarget.Image = My.Resources.Target16
    End Sub

End Class
