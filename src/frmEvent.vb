' Runs a modal dialog where the user picks an event (one of four call states, or a custom button)
' and edits text, application path and parameters, then hands the choice back as a dbResult.
' AttemptConfigure fills the combo, applies the values from the passed packet and blocks in
' ShowDialog. OK_Click replaces m_Result with a success result holding a new Configuration packet.
' Cancel or any other close leaves the failure default in place.
Imports UCClient
Friend Class frmEvent
    ''' <summary>
    ''' Default result, returned unless OK_Click replaces it.
    ''' </summary>
    Dim m_Result As New dbResult("FAILURE", "ABORTED")
    Public Function AttemptConfigure(ByVal sCaption As String, ByVal xConfig As dbPacket) As dbResult
        On Error GoTo failed
        Translate(Me)

        ' Create the list of items
        Dim xItem As dbPacket
        ' Each Id keeps the untranslated name and only Text is translated, so stored ids do not
        ' depend on the interface language.
        For Each sItem As String In "Ringing,Connected,Completed,Missed".Split(",")
            xItem = New dbPacket("Event")
            xItem.Value("Id") = sItem
            xItem.Value("Category") = "Call"
            ' To string name
            xItem.Value("Text") = QT("Call", False, "", "") & ": " & QT(sItem, False, "", "")
            ' Makes the combo display the translated Text value of each packet.
            xItem.ToStringName = "Text"
            cmbEvent.Items.Add(xItem)
        Next

        ' The only non-call event is custom buttons
        xItem = New dbPacket("Event")
        xItem.Value("Id") = "Button"
        xItem.Value("Category") = "Custom"
        ' To string name
        xItem.Value("Text") = QT("Custom", False, "", "") & ": " & QT("Button", False, "", "")
        xItem.ToStringName = "Text"
        cmbEvent.Items.Add(xItem)

        ' Changing the index from -1 to 0 raises SelectedIndexChanged, which hides the text field
        ' before the saved Id is applied.
        cmbEvent.SelectedIndex = 0

        If Len(sCaption) = 0 Then
            sCaption = QT("Event", False, "", "")
        End If

        Me.Text = sCaption

        SetComboId(cmbEvent, xConfig.Value("Id"))
        ' An unmatched Id would leave nothing selected, so the first entry is used instead.
        If cmbEvent.SelectedIndex = -1 Then
            cmbEvent.SelectedIndex = 0
        End If
        txtText.Text = xConfig.Value("Text")
        txtExe.Text = xConfig.Value("Application")
        txtParams.Text = xConfig.Value("Parameters")

        ' Blocks until the form closes, so m_Result holds whatever OK_Click stored, or the failure
        ' default.
        Me.ShowDialog()
        Return m_Result
        Exit Function
failed:
        DealError(Err.Description & "  @  frmEvent.AttemptConfigure")
        ' After reporting, execution continues at the next statement, so the dialog can still open
        ' partly filled.
        Resume Next
    End Function

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK.Click
        On Error GoTo failed

        Dim xValue As dbPacket
        ' Write the value
        xValue = New dbPacket("Configuration")
        If cmbEvent.SelectedIndex = -1 Then
            cmbEvent.SelectedIndex = 0
        End If
        ' Text is saved even when its field is hidden for a call event.
        xValue.Value("Id") = cmbEvent.SelectedItem.Id
        xValue.Value("Category") = cmbEvent.SelectedItem("Category")
        xValue.Value("Text") = txtText.Text
        xValue.Value("Application") = txtExe.Text
        xValue.Value("Parameters") = txtParams.Text
        m_Result = New dbResult("SUCCESS", xValue)

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
        Exit Sub
failed:
        DealError(Err.Description & "  @  frmEvent.OK_Click")
        Resume Next
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        On Error GoTo failed
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
        Exit Sub
failed:
        DealError(Err.Description & "  @  frmEvent.Cancel_Click")
        Resume Next
    End Sub

    Private Sub btnExe_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExe.Click
        On Error GoTo failed
        Dim oDialog As New OpenFileDialog()
        oDialog.CheckFileExists = True
        oDialog.DefaultExt = "Exe"
        oDialog.DereferenceLinks = True
        ' The current path is offered as the starting file name.
        oDialog.FileName = txtExe.Text
        oDialog.Filter = QT("Executable files", False, "", "") & " (*.exe)|*.exe|" & QT("All files", False, "", "") & " (*.*)|*.*"
        oDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        oDialog.Multiselect = False
        If oDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtExe.Text = oDialog.FileName
        End If
        oDialog.Dispose()
        Exit Sub
failed:
        DealError(Err.Description & "  @  frmEvent.Load")
        Resume Next
    End Sub

    Private Sub cmbEvent_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEvent.SelectedIndexChanged
        On Error GoTo failed

        ' The custom button is added after the four call states, so only index 4 (Count - 1) shows
        ' the text field.
        lText.Visible = (cmbEvent.SelectedIndex = cmbEvent.Items.Count - 1)
        txtText.Visible = (cmbEvent.SelectedIndex = cmbEvent.Items.Count - 1)
        Exit Sub
failed:
        DealError(Err.Description & "  @  frmEvent.cmbEvent_SelectedIndexChanged")
        Resume Next
    End Sub
End Class
