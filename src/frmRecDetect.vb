' Runs a multi-page wizard dialog that builds a recording-integration setting and hands it back to
' the caller as a dbResult. The current page is held as a string key in m_Page. btnNext_Click and
' btnBack_Click move that key between pages, and DrawPage then shows the matching panel and texts,
' so each page change is followed by a DrawPage call. For web applications, a background STA
' thread walks the open shell browser windows and their frames, and posts each page to the list
' box through BeginInvoke. For Windows applications, the user drags a target icon over a window,
' and that window's details fill the text boxes. A branch that finishes stores a SUCCESS result in
' m_Result and closes the form; otherwise AttemptConfigure returns the initial FAILURE/ABORTED
' result.
Imports mshtml
Imports SHDocVw
Imports UCClient

Public Class frmRecDetect
    ''' <summary>
    ''' Key of the page being shown; DrawPage and both navigation buttons switch on it. It starts at
    ''' INIT, so the first DrawPage from Load shows the application-type choice.
    ''' </summary>
    Public m_Page As String = "INIT"
    ''' <summary>
    ''' Result returned by AttemptConfigure. It is replaced only when a branch finishes
    ''' successfully, so Cancel, the window's close box or the NONE page all leave this
    ''' FAILURE/ABORTED value.
    ''' </summary>
    Private m_Result As New dbResult("FAILURE", "ABORTED")
    Public Delegate Sub Delegate_UpdateResult(ByVal xPacket As dbPacket)

    ''' <summary>
    ''' Shows the wizard modally and returns whatever m_Result holds once it closes; an empty
    ''' caption is replaced by a default title.
    ''' </summary>
    Public Function AttemptConfigure(ByVal sCaption As String, ByVal xConfig As dbPacket) As dbResult
        On Error GoTo PROC_ERR

        If Len(sCaption) = 0 Then sCaption = "Configure recording integration"

        Me.Text = sCaption
        ' Blocks until one of the handlers below calls Close, so m_Result is read only after the
        ' wizard has finished.
        ShowDialog()
        Return m_Result

PROC_EXIT:
        Exit Function

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.AttemptConfigure")
        ' Resume Next logs the error and continues after the failing statement, so even a failure
        ' in ShowDialog still reaches the Return of m_Result.
        Resume Next

    End Function


    ''' <summary>
    ''' Advances the wizard from the current page. Most cases only change m_Page and fall through to
    ''' DrawPage. The final pages instead store a SUCCESS result and close the dialog.
    ''' </summary>
    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        Dim cPacket As dbPacket
        Dim detThread As System.Threading.Thread

        On Error GoTo PROC_ERR

        Select Case m_Page

            Case "INIT"
                ' Select Case True compares each radio's Checked against True in order, so the
                ' first checked radio decides the branch; if none is checked, m_Page stays INIT.
                Select Case True

                    Case iniRadio1.Checked
                        m_Page = "BESPOKE"
                    Case iniRadio2.Checked
                        m_Page = "INTERNET"
                    Case iniRadio3.Checked
                        m_Page = "STANDARD3"
                    Case iniRadio4.Checked
                        m_Page = "NONE"

                End Select
            Case "BESPOKE"
                ' For example, with infRadio1 checked the next page is "BESPOKEWEB"; with any
                ' other state it is "BESPOKEOTHER".
                m_Page = "BESPOKE" & IIf(infRadio1.Checked, "WEB", "OTHER")

            Case "INTERNET"
                m_Page = "INTERNETINPUT1"
                ' do detection
                List.Items.Clear()
                ' The thread is not joined, so DrawPage shows INTERNETINPUT1 at once and entries
                ' keep arriving while the user watches.
                detThread = New System.Threading.Thread(AddressOf AsyncDetectWeb)
                ' The apartment state must be set before Start; the shell window and mshtml COM
                ' objects are used from this single-threaded apartment.
                detThread.SetApartmentState(System.Threading.ApartmentState.STA)
                detThread.Start()


            Case "INTERNETINPUT1"
                m_Page = "INTERNETINPUT2"

                ' With nothing selected, this returns before DrawPage and leaves Next disabled
                ' until List_SelectedIndexChanged sees a selection.
                If List.SelectedItem Is Nothing Then
                    btnNext.Enabled = False
                    Exit Sub
                End If
                ' UpdateResult copies the selected entry's Domain and Page into editable boxes for
                ' the next page (a page already known ends the wizard with it), then its Title.
                UpdateResult(CType(List.SelectedItem, dbPacket))
                txtTitle.Text = CType(List.SelectedItem, dbPacket).Value("Title")

            Case "INTERNETINPUT2"
                m_Page = "INTERNETINPUT3"
            Case "STANDARD"
                m_Page = "STANDARD2"
            Case "STANDARD2"
                m_Page = "STANDARD3"
            Case "STANDARD3"
                m_Page = "STANDARD4"
            Case "NONE"
                Me.Close()

            Case "INTERNETINPUT3"
                ' Web result: domain as Application, page path as Form, and the title, all taken
                ' from the boxes the user may have edited, plus Modify\MuteOn set to "1".
                cPacket = New dbPacket("RecordDetect")
                cPacket.Value("Add\Internet\Type") = "Internet"
                cPacket.Value("Add\Internet\Application") = txtDomain.Text
                cPacket.Value("Add\Internet\Form") = txtPage.Text
                cPacket.Value("Add\Internet\Title") = txtTitle.Text
                cPacket.Value("Modify\MuteOn") = "1"
                m_Result = New dbResult("SUCCESS", cPacket)
                ' Close does not leave this method, so execution still reaches DrawPage below
                ' after the dialog has been told to close.
                Me.Close()


            Case "STANDARD4"
                ' Windows result with the same layout under Add\Windows, filled from the values
                ' the drag detection put into txtApp, txtForm and txtCaption.
                cPacket = New dbPacket("RecordDetect")
                cPacket.Value("Add\Windows\Type") = "Windows"
                cPacket.Value("Add\Windows\Application") = txtApp.Text
                cPacket.Value("Add\Windows\Form") = txtForm.Text
                cPacket.Value("Add\Windows\Title") = txtCaption.Text
                cPacket.Value("Modify\MuteOn") = "1"
                m_Result = New dbResult("SUCCESS", cPacket)
                Me.Close()

            ' The bespoke pages only show instructions, so success here carries an empty
            ' RecordDetect packet.
            Case "BESPOKEWEB", "BESPOKEOTHER"
                ' close wizard
                m_Result = New dbResult("SUCCESS", New dbPacket("RecordDetect"))
                Me.Close()


        End Select


        DrawPage()

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.btnNext_Click")
        Resume Next
    End Sub

    ''' <summary>
    ''' Maps each page to the one before it, then redraws. INIT maps to itself, but DrawPage
    ''' disables Back there.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        On Error GoTo PROC_ERR

        Select Case m_Page


            Case "INIT", "BESPOKE", "INTERNET", "STANDARD", "NONE"
                m_Page = "INIT"
            Case "NONE2"
                m_Page = "NONE"
            Case "STANDARD4"
                m_Page = "STANDARD3"
            ' Back from STANDARD3 returns to INIT because Next from INIT's third radio jumps
            ' straight to STANDARD3.
            Case "STANDARD3"
                m_Page = "INIT"
            Case "STANDARD2"
                m_Page = "STANDARD"
            ' Returning to INTERNET shows its info page again, and pressing Detect there clears
            ' the list and runs a new scan.
            Case "INTERNETINPUT1"
                m_Page = "INTERNET"
            Case "INTERNETINPUT2"
                m_Page = "INTERNETINPUT1"
            Case "INTERNETINPUT3"
                m_Page = "INTERNETINPUT2"
            Case "INTERNET2"
                m_Page = "INTERNET1"
            Case "INTERNET3"
                m_Page = "INTERNET2"
            Case "BESPOKEWEB", "BESPOKEOTHER"
                m_Page = "BESPOKE"

        End Select

        DrawPage()

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.btnBack_Click")
        Resume Next
    End Sub

    Private Sub frmRecDetect_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo PROC_ERR

        FenviLor.Translate(Me)
        ' Default choices, so Next always has a checked radio on the INIT and BESPOKE pages.
        iniRadio1.Checked = True
        infRadio1.Checked = True
        DrawPage()

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.Load")
        Resume Next
    End Sub

    ''' <summary>
    ''' Hides every panel, re-enables both buttons and resets the Next caption, then lets the case
    ''' for m_Page show one panel and override only what that page needs. Anything a page does not
    ''' set keeps the reset state.
    ''' </summary>
    Private Sub DrawPage()
        Dim sText As String

        On Error GoTo PROC_ERR

        pnlDetect.Visible = False
        pnlDetect1.Visible = False
        pnlDetect2.Visible = False
        pnlDetect3.Visible = False
        pnlInfo.Visible = False
        pnlInit.Visible = False


        btnBack.Enabled = True
        btnNext.Enabled = True

        ' Emptying these texts is what hides the two info radios on every page except BESPOKE,
        ' through the Visible checks at the end.
        infRadio1.Text = ""
        infRadio2.Text = ""
        ' Pages that end the wizard replace this caption with Close, and INTERNET replaces it with
        ' Detect.
        btnNext.Text = QT("&Next", True, "", "")

        Select Case m_Page

            Case "INIT"
                pnlInit.Visible = True
                lblHead.Text = QT("Set up recording integration", False, "", "")
                btnBack.Enabled = False
                ' Resetting this on INIT means the BESPOKE page always opens with the web option
                ' selected.
                infRadio1.Checked = True
                iniLabel.Text = QT("Select the type of application that you want to integrate with:", False, "", "")
                iniRadio1.Text = QT("I have written the application myself or someone can &customize it as required", True, "", "")
                iniRadio2.Text = QT("The application runs inside a web &browser", True, "", "")
                iniRadio3.Text = QT("Any other type of standard &Windows application", True, "", "")
                iniRadio4.Text = QT("N&one of the above choices work", True, "", "")

            Case "BESPOKE"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Custom application", False, "", "")
                infLabel.Text = QT("There are a number of ways that you can build recording integration directly into your application. The best way depends on the type of application that you have built.", False, "", "") & vbCrLf & vbCrLf & QT("Please select one of the options below for further instructions:", False, "", "")
                infRadio1.Text = QT("The application runs inside a web &browser", True, "", "")
                infRadio2.Text = QT("Any other type of standard &Windows application", True, "", "")

            Case "BESPOKEWEB"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Custom application", False, "", "") & ": " & QT("Internet application", False, "", "")
                infLabel.Text = QT("To suspend and resume recording manually you will need to communicate with the PhoneHelper.session object. The following JavaScript example shows how to do this:", False, "", "") & vbCrLf & "" & vbCrLf & "        var oHelper = new ActiveXObject('PhoneHelper.Session');" & vbCrLf & "        oHelper.doAction('RecordSuspend');" & vbCrLf & "" & vbCrLf & "OR" & vbCrLf & "        oHelper.doAction('RecordResume');" & vbCrLf & "" & vbCrLf & QT("If your users will be using Internet Explorer then you may prefer using the '<1>' option.", False, QT("The application runs inside a web browser", False, "", ""), "")
                btnNext.Text = QT("&Close", True, "", "")

            Case "BESPOKEOTHER"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Custom application", False, "", "") & ": " & QT("Standard Windows application", False, "", "")
                infLabel.Text = QT("The best way to integrate recording from standard applications is to have your program run (or shell) the PhoneHelper program with the command line syntax from the following Visual Basic example:", False, "", "") & vbCrLf & "" & vbCrLf & "    shell(""PhoneHelper.exe RecordResume"")" & vbCrLf & "    shell(""PhoneHelper.exe RecordSuspend"")" & vbCrLf & "" & vbCrLf & vbCrLf & QT("The exact syntax will vary from language to language but the principle remains the same. Call the PhoneHelper.exe program with a command line of RecordResume or RecordSuspend.", False, "", "")
                btnNext.Text = QT("&Close", True, "", "")


            Case "INTERNET"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Internet application", False, "", "")
                infLabel.Text = QT("You can configure recording integration to detect when your web browser visits a certain page.", False, "", "") & " " & QT("For instance, when your load the web page to process credit card payments, recording could be automatically suspended.", False, "", "") & vbCrLf & vbCrLf & QT("A detection process is used to learn the application.", False, "", "") & " " & QT("Please load the web page to the appropriate point for detection and press '<1>'.", True, QT("&Detect", False, "", ""), "") & vbCrLf & vbCrLf & QT("Please note, only Internet Explorer is supported at present.", False, "", "")
                btnNext.Text = QT("&Detect", True, "", "")

            Case "INTERNET2"
                pnlDetect.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Internet application", False, "", "") & ": " & QT("Detection", False, "", "")
                detLabel.Text = QT("", False, "", "")

            Case "INTERNETINPUT1"
                pnlDetect1.Visible = True
                Label11.Text = QT("Please wait while the open pages are detected. If you see the window you are looking for, select it and press '<1>'.", False, QT("Next", False, "", ""), "")
                ' Detection may still be filling the list, so Next is enabled only once an entry
                ' is selected.
                btnNext.Enabled = Not List.SelectedItem Is Nothing

            Case "INTERNETINPUT2"
                pnlDetect2.Visible = True

            Case "INTERNETINPUT3"
                pnlInfo.Visible = True
                infLabel.Text = QT("You have completed the detection wizard.  Press '<1>' to save your settings.", False, QT("Close", False, "", ""), "")
                btnNext.Text = QT("&Close", True, "", "")


            Case "STANDARD2"
                pnlDetect2.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Standard application", False, "", "") & ": " & QT("Detection", False, "", "")
                resApp.Text = QT("&Application:", True, "", "")
                resForm.Text = QT("&Form:", True, "", "")

            Case "STANDARD3"
                pnlDetect3.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Standard application", False, "", "") & ": " & QT("Detection", False, "", "")
                detLabel2.Text = QT("A detection process is used to learn the application.", False, "", "") & vbCrLf & vbCrLf & QT("1)", False, "", "") & " " & QT("Click on the target icon below ", False, "", "") & vbCrLf & vbCrLf & QT("2)", False, "", "") & " " & QT("Drag the target icon to the window that allows the entry of credit card details", False, "", "") & vbCrLf & vbCrLf & QT("3)", False, "", "") & " " & QT("Release the mouse button when the target is above the window", False, "", "")
                detDrag.Text = QT("(Drag the target icon to the window to detect)", False, "", "")
                setRecAppDrag.Image = My.Resources.Target16

            Case "STANDARD4"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Standard application", False, "", "") & ": " & QT("Detection", False, "", "")
                ' If all three boxes are empty or only whitespace, the trimmed concatenation has
                ' length 0 and a warning replaces the save instructions; Close is offered either
                ' way.
                If Len(Trim(txtApp.Text) & Trim(txtForm.Text) & Trim(txtCaption.Text)) = 0 Then
                    infLabel.Text = QT("No text box was detected. This application may not be supported.", False, "", "")
                Else
                    infLabel.Text = QT("Press 'Close' to save these settings.", False, "", "") & vbCrLf & vbCrLf & QT("It may be necessary to tweak these values. If you have problems then you could try removing or editing one of the values and trying again.", False, "", "") & vbCrLf & vbCrLf & QT("It is normally necessary to close and then re-open the application first.", False, "", "")
                End If
                btnNext.Text = QT("&Close", True, "", "")

            Case "NONE"
                pnlInfo.Visible = True
                lblHead.Text = QT("Recording", False, "", "") & ": " & QT("Alternative methods", False, "", "")
                infLabel.Text = QT("None of the other methods were successful", False, "", "") & vbCrLf & vbCrLf & QT("Recording integration can be complex. Please contact the support team for further guidance.", False, "", "")
                btnNext.Text = QT("&Close", True, "", "")

        End Select

        ' A radio is visible only when the page gave it text.
        infRadio1.Visible = Len(infRadio1.Text) > 0
        infRadio2.Visible = Len(infRadio2.Text) > 0

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.DrawPage")
        Resume Next

    End Sub

    Public Delegate Sub Delegate_UpdateList(ByVal cList As ListBox, ByVal xItem As dbPacket)
    ''' <summary>
    ''' Target of BeginInvoke from the detection thread. It runs on the UI thread, where the ListBox
    ''' may safely be changed.
    ''' </summary>
    Public Sub UpdateList(ByVal cList As ListBox, ByVal xItem As dbPacket)
        On Error GoTo PROC_ERR

        cList.Items.Add(xItem)


PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.UpdateLabel")
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills the INTERNETINPUT2 boxes from a detected entry unless GetInternetKnown already has a
    ''' match.
    ''' </summary>
    Public Sub UpdateResult(ByVal xPacket As dbPacket)
        On Error GoTo PROC_ERR

        Dim xFound As dbPacket = Nothing
        ' Any non-Nothing return counts as a match and becomes the result unchanged, instead of a
        ' packet built from the text boxes.
        xFound = GetInternetKnown(xPacket)
        If Not xFound Is Nothing Then
            ' is already known so exit without displaying this page
            m_Result = New dbResult("SUCCESS", xFound)
            Me.Close()
            Exit Sub
        End If
        txtDomain.Text = xPacket.Value("Domain")
        txtPage.Text = xPacket.Value("Page")
        txtTitle.Text = xPacket.Value("Input")
        resStatus.Text = QT("Completed", False, "", "")

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.UpdateResult")
        Resume Next
    End Sub


    ''' <summary>
    ''' Runs on the STA thread started by btnNext_Click. It scans each shell window that is not busy
    ''' and whose document is an HTML document; other windows yield Nothing from TryCast and are
    ''' skipped.
    ''' </summary>
    Public Sub AsyncDetectWeb(ByVal state As Object)

        Dim cIEs As SHDocVw.ShellWindows
        Dim cIE As SHDocVw.InternetExplorer
        Dim doc As HTMLDocument

        On Error GoTo PROC_ERR

        cIEs = New ShellWindows
        For Each cIE In cIEs
            If Not cIE.Busy Then
                ' Reading Document may throw, so errors are ignored only around this read; doc
                ' then stays Nothing and the window is skipped.
                On Error Resume Next
                doc = Nothing
                doc = TryCast(cIE.Document, HTMLDocument)

                On Error GoTo PROC_ERR
                If Not doc Is Nothing Then
                    ' For example, a URL starting with "outlook:" upper-cases its first 8
                    ' characters to "OUTLOOK:" and that window is skipped.
                    If UCase(Strings.Left(doc.url, 8)) = "OUTLOOK:" Then
                        Continue For
                    End If
                    ' Top-level documents start at depth 0 for the frame recursion limit.
                    Call GetInternetChildren(doc, 0)
                End If
            End If
        Next

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.AsyncDetectInput")
        Resume Next

    End Sub


    ''' <summary>
    ''' Adds one list entry for doc and then recurses into its frames. Entries are posted to the UI
    ''' thread in traversal order, parent before children.
    ''' </summary>
    Public Sub GetInternetChildren(ByVal doc As mshtml.HTMLDocument, ByVal iDepth As Integer)

        Dim iFrames As mshtml.IHTMLFramesCollection2
        Dim iFrame As mshtml.HTMLWindow2
        Dim iRootDoc As mshtml.IHTMLDocument2
        Dim iCnt As Integer
        Dim sTitle As String = ""
        Dim xItem As New dbPacket("Item")
        xItem.ToStringName = "Name"

        On Error GoTo PROC_ERR

        If doc Is Nothing Then
            Exit Sub
        End If

        sTitle = doc.title
        ' A document with URL U and title T is listed as "U (T)"; with an empty title, it is
        ' listed as U alone.
        xItem.Value("Name") = doc.url & IIf(Len(sTitle) > 0, " (" & sTitle & ")", "")

        ' Hostname and path become Domain and Page, which UpdateResult later copies into txtDomain
        ' and txtPage.
        xItem.Value("Domain") = doc.location.hostname
        xItem.Value("Page") = doc.location.pathname
        xItem.Value("Title") = doc.title.ToString

        ' BeginInvoke posts the call to the UI thread and returns without waiting, so the scan
        ' carries on while items are added.
        Me.List.BeginInvoke(New Delegate_UpdateList(AddressOf Me.UpdateList), Me.List, xItem)

        ' Documents down to depth 11 are still listed, but only depths 0 to 10 have their frames
        ' scanned, so at most 12 levels appear.
        If iDepth > 10 Then
            Exit Sub
        End If

        ' A document without a body is still listed, but its frames are not visited.
        If doc.body Is Nothing Then
            Exit Sub
        End If

        iFrames = Nothing
        ' Reading frames can throw, for example for content from another domain; the variable then
        ' stays Nothing and scanning of this document stops.
        On Error Resume Next
        iFrames = doc.frames
        On Error GoTo PROC_ERR
        If iFrames Is Nothing Then Exit Sub
        For iCnt = 0 To iFrames.length - 1
            iFrame = Nothing
            iFrame = iFrames.item(iCnt)
            If iFrame Is Nothing Then Continue For
            ' If the frame's document cannot be read, iRootDoc stays Nothing and the recursive
            ' call returns at its Nothing check.
            On Error Resume Next
            iRootDoc = Nothing
            iRootDoc = iFrame.document
            On Error GoTo PROC_ERR
            GetInternetChildren(iRootDoc, iDepth + 1)
        Next


PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.GetInternetChildren")
        Resume Next
    End Sub

    ''' <summary>
    ''' Starts a drag detection. While the mouse button is held, the control keeps receiving
    ''' MouseMove events even outside its bounds. Hiding the owner form lets windows behind it be
    ''' targeted.
    ''' </summary>
    Private Sub setRecAppDrag_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles setRecAppDrag.MouseDown
        On Error GoTo PROC_ERR

        m_Dragging = True

        setRecAppDrag.Cursor = Cursors.Cross
        setRecAppDrag.Image = Nothing
        If Not Me.Owner Is Nothing Then
            Me.Owner.Visible = False
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ frmDetect.setRecAppDrag_MouseDown")
        Resume Next
    End Sub

    ''' <summary>
    ''' Set by MouseDown and cleared by MouseUp; MouseMove reads windows only while it is True.
    ''' </summary>
    Private m_Dragging As Boolean = False
    ''' <summary>
    ''' Handle of the window last found under the pointer, or zero when there is none.
    ''' </summary>
    Private m_hWndCurrent As IntPtr = IntPtr.Zero

    Private Sub setRecAppDrag_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles setRecAppDrag.MouseMove

        Dim hWnd As IntPtr
        Dim sClass As String
        Dim sInput As String
        On Error GoTo PROC_ERR

        If m_Dragging Then

            ' MousePosition is in screen coordinates, which is what WindowFromPoint expects.
            hWnd = Win32.WindowFromPoint(Control.MousePosition)

            ' The icon's own window is ignored, so the boxes are not filled from this dialog when
            ' a drag begins.
            If hWnd = setRecAppDrag.Handle Then hWnd = IntPtr.Zero

            If hWnd <> m_hWndCurrent Then
                m_hWndCurrent = hWnd
            End If

            sClass = Win32.GetClassName(hWnd)

            ' A zero handle leaves the boxes unchanged, so they keep the values from the last
            ' window hovered over.
            If hWnd <> IntPtr.Zero Then

                txtApp.Text = Win32.GetApplication(hWnd)

                txtForm.Text = ""
                txtForm.Text = sClass
                ' The window text is cut to at most 100 characters before it is shown.
                sInput = Strings.Left(Win32.GetWindowText(hWnd), 100)

                txtCaption.Text = sInput
                ' Val reads a leading number, so text "42abc" gives 42 and shows the tick, while
                ' "abc" gives 0 and shows the unknown icon.
                setRecAppDrag.Image = IIf(Val(sInput) > 0, My.Resources.Tick16, My.Resources.Unknown16)

            End If

        End If
PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ frmDetect.setRecAppDrag_MouseMove")
        Resume Next

    End Sub

    Private Sub setRecAppDrag_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles setRecAppDrag.MouseUp

        On Error GoTo PROC_ERR

        ' The owner is restored on every release, even one that did not start a drag.
        If Not Me.Owner Is Nothing Then
            Me.Owner.Visible = True
        End If

        If m_Dragging Then

            ' The detected values stay in txtApp, txtForm and txtCaption; STANDARD4 checks them,
            ' and Close from there packs them into the result.
            m_Dragging = False
            setRecAppDrag.Cursor = Cursors.Default
            setRecAppDrag.Image = My.Resources.Target16
            detDrag.Text = QT("(Drag the target icon to the window to detect)", False, "", "")

            Dim xPacket As dbPacket
            Dim xPacket2 As New dbPacket
            xPacket = Nothing
            xPacket2.Value("Application") = txtApp.Text
            xPacket2.Value("Form") = txtForm.Text
            xPacket2.Value("Textbox") = txtCaption.Text

            If Not xPacket Is Nothing Then
                m_Result = New dbResult("SUCCESS", xPacket)
                Me.Close()
            End If

        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & " @ frmDetect.setRecAppDrag_MouseUp")
        Resume Next
    End Sub

    ''' <summary>
    ''' Closes without touching m_Result, so the caller gets the FAILURE/ABORTED default unless a
    ''' success was already stored.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        On Error GoTo PROC_ERR

        Me.Close()

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.btnCancel_Click")
        Resume Next
    End Sub

    Private Sub List_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles List.SelectedIndexChanged
        On Error GoTo PROC_ERR

        ' Ties Next to having a detected page selected on the INTERNETINPUT1 list.
        btnNext.Enabled = Not List.SelectedItem Is Nothing

PROC_EXIT:
        Exit Sub

PROC_ERR:
        DealError(Err.Description & "  @  frmRecDetect.List_SelectedIndexChanged")
        Resume Next
    End Sub
End Class
