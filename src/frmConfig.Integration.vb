' Code for the integration side of the configuration form: CRM add-in discovery and setup, server
' detection over UDP, dialing-application rows, sound pickers and copying grid text.
' RenderSettingsCrm runs twice, first with no state to scan add-in DLLs and then, through
' BeginInvoke, with the found packets to fill setAppType. Until that second pass sets m_CrmReady,
' LoadCrmConfig only records the requested id in m_CrmPendingId, and the second pass replays it.
' Server detection broadcasts a request, and Udp_Async waits for one reply and hands the sender's
' address to Udp_Set on the form's thread.
Imports UCClient

Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Public Sub LoadCrmConfig(ByVal sId As String)
        On Error GoTo DealError
        Dim xConfig As dbPacket = Nothing

        ' Before the add-in list is ready, the id is queued. An empty id is stored as "*" because
        ' the replay in RenderSettingsCrm only runs when m_CrmPendingId is non-empty, so a request
        ' for a new, empty entry would otherwise be lost.
        If m_CrmReady = False Then
            m_CrmPendingId = sId
            If Len(m_CrmPendingId) = 0 Then m_CrmPendingId = "*"
            Return
        End If

        ' Turns the "*" placeholder back into the empty id that means a new, unsaved entry.
        If sId = "*" Then sId = ""


        ' An unknown id falls back to an empty packet, so every later Value lookup reads defaults
        ' instead of failing.
        If Not cfgCrm.TryGetValue(sId, xConfig) Then
            xConfig = New dbPacket()
        End If


        pnlCRMTest.Visible = False
        pnlCRMOptions.Controls.Clear()
        pnlCRMOptions.Height = 0

        pnlCRM.Tag = sId

        ' The Tag on setAppEnable drives setAppEnable_Click: SET for a new entry, or
        ' ENABLE/DISABLE for a saved one, depending on its Disabled value. The add-in type can
        ' only be changed while the entry is new.
        If Len(sId) = 0 Then
            setAppEnable.Text = QT("S&et", True)
            setAppEnable.Tag = "SET"
            setAppType.Enabled = True
        Else
            If IsTrue(xConfig.Value("Disabled", "0")) Then
                setAppEnable.Text = QT("&Enable", True)
                setAppEnable.Tag = "ENABLE"
                pnlCRMOptions.Enabled = False
                pnlCRMTest.Enabled = False
            Else
                setAppEnable.Text = QT("Disabl&e", True)
                setAppEnable.Tag = "DISABLE"
                pnlCRMOptions.Enabled = True
                pnlCRMTest.Enabled = True
            End If
            setAppType.Enabled = False
            btnDelete.Visible = True
        End If


        ' The combo is set from ShortName before SetApp reads setAppType.SelectedItem, so the
        ' options panel is built for the stored add-in type and the id held in pnlCRM.Tag.
        SetComboId(setAppType, CStr(xConfig.Value("ShortName")))
        setAppName.Text = CStr(xConfig.Value("Name"))
        SetApp(DirectCast(setAppType.SelectedItem, dbPacket), CStr(pnlCRM.Tag))

        setAppTestTel.Text = ""
        setAppTestResult.Text = ""

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.LoadCrmConfig")
        Resume Next
    End Sub

    Private Sub setServerDetect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setServerDetect.Click
        On Error GoTo DealError

        ' Any socket from an earlier detection is closed before a new one is created.
        If udp IsNot Nothing Then udp.Close()
        udp = New Net.Sockets.UdpClient()
        Dim xRequest() As Byte = System.Text.Encoding.Unicode.GetBytes("<packet><command>FindServer</command></packet>")
        ' The request is sent as UTF-16 text to the address of setting Machine\DetectAddress, by
        ' default every host on the local segment.
        udp.Send(xRequest, xRequest.Length, xCombinedSettings.Value("Machine\DetectAddress", "255.255.255.255"), 21059)

        ' The wait for a reply runs on a pool thread so the blocking Receive does not freeze the
        ' form.
        Threading.ThreadPool.QueueUserWorkItem(AddressOf Udp_Async, Nothing)

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.setServerDetect_Click")
        Resume Next
    End Sub

    Public Sub Udp_Async(ByVal state As Object)
        On Error GoTo DealError
        Dim result As String

        Dim endp As Net.IPEndPoint = Nothing
        ' Receive blocks until the first datagram arrives, and only that first reply is used. It
        ' fills endp with the sender.
        Dim xReply() As Byte = udp.Receive(endp)
        result = System.Text.Encoding.Unicode.GetString(xReply)
        ' Runs on a pool thread, so the form is updated through BeginInvoke. The server address is
        ' taken from the reply's source address, not from its contents.
        BeginInvoke(New Udp_Set_Delegate(AddressOf Udp_Set), endp.Address.ToString)

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.Udp_Async")
        Resume Next
    End Sub

    Public Sub Udp_Set(ByVal sAddress As String)
        On Error GoTo DealError

        setServer.Text = sAddress

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.Udp_Set")
        Resume Next
    End Sub

    Private Sub setUserMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setUserMode3.CheckedChanged, setUserMode2.CheckedChanged, setUserMode1.CheckedChanged
        On Error GoTo DealError

        ' Of the three user modes, only setUserMode2 enables the user name and password fields.
        setUserName.Enabled = setUserMode2.Checked
        setUserPassword.Enabled = setUserName.Enabled

        Return
DealError:
        DealError(Err.Description & "  @  frmConfig.setUserMode_CheckedChanged")
        Resume Next
    End Sub

    Private Sub verCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles verCopy.Click
        On Error GoTo DealError

        Dim xText As New Text.StringBuilder
        ' Each row becomes one line of columns 1 to 3 joined by tabs. Column 0 is left out.
        For Each xRow As DataGridViewRow In verGrid.Rows
            xText.AppendLine(CStr(xRow.Cells(1).Value & vbTab & xRow.Cells(2).Value & vbTab & xRow.Cells(3).Value))
        Next
        Clipboard.SetText(xText.ToString)

        Return
DealError:
        DealError(Err.Description & "  @  frmConfig.verCopy_Click")
        Resume Next
    End Sub

    Private Sub logCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles logCopy.Click
        On Error GoTo DealError

        Dim xText As New Text.StringBuilder
        ' Same tab-separated format as verCopy_Click: columns 1 to 3 per row, column 0 left out.
        For Each xRow As DataGridViewRow In logGrid.Rows
            xText.AppendLine(CStr(xRow.Cells(1).Value & vbTab & xRow.Cells(2).Value & vbTab & xRow.Cells(3).Value))
        Next
        Clipboard.SetText(xText.ToString)

        Return
DealError:
        DealError(Err.Description & "  @  frmConfig.logCopy_Click")
        Resume Next
    End Sub

    Private Sub btnLoadPlay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWaitingPlay.Click, btnRingingPlay.Click, btnWaitingLoad.Click, btnRingingLoad.Click, btnMessagePlay.Click, btnMessageLoad.Click
        On Error GoTo DealError

        Dim txtSound As TextBox
        ' The target box comes from characters 4 to 7 of the button name. For example
        ' "btnRingingPlay" gives "Ring", and "btnMessageLoad" gives "Mess". A name that matches
        ' none of them returns without action.
        Select Case UCase(Mid(sender.name, 4, 4))
            Case "RING"
                txtSound = setRingingSound
            Case "WAIT"
                txtSound = setWaitingSound
            Case "MESS"
                txtSound = setMessageSound
            Case Else
                Return
        End Select

        ' The last four characters pick the action. "Play" plays the file currently in the box,
        ' and any other suffix ("Load") opens a file picker.
        If UCase(Strings.Right(sender.name, 4)) = "PLAY" Then
            PlaySound(SoundType.Message, txtSound.Text)
        Else
            Dim oDialog As New OpenFileDialog()
            oDialog.CheckFileExists = True
            oDialog.DefaultExt = "wav"
            oDialog.DereferenceLinks = True
            oDialog.FileName = txtSound.Text
            oDialog.Filter = QT("Sound files") & " (*.wav;*.mid)|*.wav;*.mid|" & QT("All files") & " (*.*)|*.*"
            ' The picker starts in a per-user application-data folder named from gAppName followed
            ' by "Sounds", and it is seeded with the current file name.
            oDialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "Sounds"
            oDialog.Multiselect = False
            If oDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                txtSound.Text = oDialog.FileName
            End If
            oDialog.Dispose()
        End If

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.btnLoadPlay_Click")
        Resume Next
    End Sub

    Private Sub setDialApp_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setDialApp.CheckedChanged
        On Error GoTo DealError

        ' The dialing grid is only usable while dial-from-application is checked.
        grdDialing.Enabled = setDialApp.Checked

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.setDialApp_CheckedChanged")
        Resume Next
    End Sub

    Private Sub setDialApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setDialAppImport.Click, setDialAppEdit.Click, setDialAppDelete.Click, setDialAppAdd.Click, setDialAppExport.Click
        On Error GoTo DealError

        Select Case UCase(sender.name)
            Case "SETDIALAPPADD"
                Dim xfrm As New frmDialDetect()
                xfrm.Owner = Me
                Dim xr As dbResult = xfrm.AttemptConfigure("", New dbPacket())
                If xr.Success Then
                    Dim xPacket As dbPacket = xr.Packet

                    ' Each Modify flag in the detected packet overrides its checkbox, and the
                    ' current state is kept when a flag is missing. For the web option InternetOn
                    ' is read first, then InternetLinkOn, then the checkbox.
                    setDialApp.Checked = IsTrue(xPacket.Value("Modify\ApplicationOn", setDialApp.Checked))
                    setDialClipboard.Checked = IsTrue(xPacket.Value("Modify\ClipboardOn", setDialClipboard.Checked))
                    setDialTapi.Checked = IsTrue(xPacket.Value("Modify\TapiOn", setDialTapi.Checked))
                    setDialWebLink.Checked = IsTrue(xPacket.Value("Modify\InternetOn", xPacket.Value("Modify\InternetLinkOn", setDialWebLink.Checked)))

                    Dim nRow As Integer
                    For Each xp As dbPacket In xPacket.SubPacket("Add").SubPackets
                        With grdDialing.Rows
                            ' The icon is Application16 only for Type "WINDOWS" (any case), and
                            ' IE16 for every other type. The row's Tag keeps the whole packet,
                            ' which export writes back out.
                            nRow = .Add(New Object() {IIf(UCase(xp.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16), QT(CStr(xp.Value("Type"))), xp.Value("Application"), xp.Value("Form"), xp.Value("Textbox")})
                            grdDialing.Rows(nRow).Tag = xp
                        End With
                    Next
                End If
            Case "SETDIALAPPEDIT"
                Dim xfrm As New frmDialRec()
                xfrm.Owner = Me
                ' Edit and delete both act on the first selected row.
                Dim xp As dbPacket = DirectCast(grdDialing.SelectedRows(0).Tag, dbPacket)
                Dim xr As dbResult = xfrm.AttemptConfigureDial(QT("Edit"), xp)
                If xr.Success Then
                    ' Result is cleared before the packet is written back into the row.
                    xr.Packet.Value("Result") = ""
                    SetDialRow(grdDialing.SelectedRows(0).Index, xr.Packet)
                End If
            Case "SETDIALAPPDELETE"
                grdDialing.Rows.Remove(grdDialing.SelectedRows(0))
                ' The selection handler is called by hand so controls that depend on the selection
                ' are refreshed after the row is gone.
                Me.grdDialing_SelectionChanged(Nothing, Nothing)
            Case "SETDIALAPPIMPORT"
                dlgImport.FileName = "dial.settings"
                dlgImport.Filter = QT("Settings file") & "|*.settings"
                dlgImport.Title = QT("Import settings")

                Select Case dlgImport.ShowDialog()
                    Case Windows.Forms.DialogResult.OK
                        Dim xs As dbPacket = UCDatabase.StringToPacket(My.Computer.FileSystem.ReadAllText(dlgImport.FileName))
                        ' A file that fails to parse, or gives an invalid packet, ends the import
                        ' with no rows added.
                        If xs Is Nothing OrElse xs.Valid = False Then Return
                        Dim nRow As Integer
                        ' Imported rows are appended to the existing ones, built the same way as
                        ' rows from the detection dialog.
                        For Each xp As dbPacket In xs.SubPackets
                            With grdDialing.Rows
                                nRow = .Add(New Object() {IIf(UCase(xp.Value("Type")) = "WINDOWS", My.Resources.Application16, My.Resources.IE16), QT(CStr(xp.Value("Type"))), xp.Value("Application"), xp.Value("Form"), xp.Value("Textbox")})
                                grdDialing.Rows(nRow).Tag = xp
                            End With
                        Next
                    Case Else
                        Return
                End Select

            Case "SETDIALAPPEXPORT"
                dlgExport.FileName = "dial.settings"
                dlgExport.Filter = QT("Settings file") & "|*.settings"
                dlgExport.Title = QT("Export settings")

                Select Case dlgExport.ShowDialog()
                    Case Windows.Forms.DialogResult.OK
                        ' Each row's Tag packet is gathered under a Settings packet and saved as
                        ' its XML, which import reads back with StringToPacket.
                        Dim xs As New dbPacket("Settings")
                        For Each xr As DataGridViewRow In grdDialing.Rows
                            xs.Append(xr.Tag)
                        Next
                        My.Computer.FileSystem.WriteAllText(dlgExport.FileName, xs.OuterXml, False)
                End Select
        End Select

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.setDialApporWeb_Click")
        Resume Next
    End Sub

    Public Sub RenderSettingsCrm(ByVal state As Object)
        On Error GoTo DealError

        ' Both branding lists are wrapped in commas so a whole name can be matched as ",Name,".
        ' For example AddinInclude "Foo,Bar" becomes ",Foo,Bar," and type Foo matches ",Foo,".
        ' With the default "*", each list is ",*," of length 3.
        Dim asInclude As String = "," & libBranding.GetBrandingText("AddinInclude", "*") & ","
        Dim asExclude As String = "," & libBranding.GetBrandingText("AddinExclude", "*") & ","

        If state Is Nothing Then
            ' With -beta on the command line, both lists are cleared, so the include test below
            ' lets every type through.
            If InStr(Command(), "-beta", CompareMethod.Text) Then asInclude = "" : asExclude = ""

            'get object list
            Dim xAssembly As Reflection.Assembly
            Dim xContacts As Interfaces.IDeviceContacts
            Dim xp As dbPacket
            Dim sName As String

            Dim xAddins As New dbPacket()

            ' Only top-level files named addin*.dll plus devOutlook.dll in the program folder are
            ' scanned.
            For Each sFile As String In My.Computer.FileSystem.GetFiles(My.Application.Info.DirectoryPath, FileIO.SearchOption.SearchTopLevelOnly, "addin*.dll", "devOutlook.dll")

                xAssembly = Nothing
                xAssembly = System.Reflection.Assembly.LoadFile(sFile)

                Dim xTypes() As System.Type = Nothing
                xTypes = xAssembly.GetExportedTypes

                ' If LoadFile or GetExportedTypes raises an error, the handler logs it and Resume
                ' Next carries on with xTypes still Nothing, so the DLL is listed as a
                ' placeholder. For "C:\App\addinFoo.dll", Mid after "addin" gives "Foo.dll" and
                ' Left up to the first dot gives "Foo".
                If xTypes Is Nothing Then
                    'addin assembly won't load (i.e. missing file)
                    'create dummy entry
                    sName = Mid(sFile, InStr(sFile, "addin", CompareMethod.Text) + 5)
                    sName = Strings.Left(sName, InStr(sName & ".", ".") - 1)
                    xp = New dbPacket("App", "Name=" & sName & ",Filename=" & Replace(sFile, My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar, ""))
                    xp.Value("Description") = sName & " - not installed"
                    xAddins.Append(xp)
                Else
                    For Each xType As System.Type In (xTypes)
                        If xType.GetInterface("IDeviceContacts", True) IsNot Nothing Then
                            ' Types named ContactsBase (any case), names starting with "_" and
                            ' names on the exclude list are skipped. The exclude test is
                            ' case-sensitive and the include test is not.
                            If UCase(xType.Name) = "CONTACTSBASE" OrElse Strings.Left(xType.Name, 1) = "_" OrElse InStr(asExclude, "," & xType.Name & ",") > 0 Then
                            Else
                                ' A length of 3 or less means the include list is the default
                                ' ",*," or empty, so every remaining type is accepted.
                                If Len(asInclude) <= 3 OrElse InStr(asInclude, "," & xType.Name & ",", CompareMethod.Text) Then
                                    ' An instance is created only to read its display Name. Types
                                    ' that cannot be created are left out, and the type name is
                                    ' used when Name is empty.
                                    xContacts = DirectCast(CreateNetObjectFrom(sFile, xType.FullName), Interfaces.IDeviceContacts)
                                    If xContacts Is Nothing Then Continue For
                                    xp = New dbPacket("App", "Name=" & xType.FullName & ",Filename=" & Replace(sFile, My.Application.Info.DirectoryPath & IO.Path.DirectorySeparatorChar, ""))
                                    sName = CStr(xContacts.GetProperty("Name"))
                                    If Len(sName) = 0 Then sName = xType.Name
                                    xp.Value("Description") = sName
                                    xAddins.Append(xp)
                                    xContacts = Nothing
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' The scan result is kept in gxAddins even when the form is hidden. The combo is only
            ' filled if the form is visible, by calling this method again on the UI thread with
            ' the packet as state.
            gxAddins = xAddins

            If Me.Visible Then BeginInvoke(New Delegate_RenderSettingsCrm(AddressOf RenderSettingsCrm), xAddins)
        Else

            Dim xp As dbPacket = DirectCast(state, dbPacket)

            'populate drop down
            setAppType.Items.Clear()
            Dim xApp As dbPacket
            xApp = New dbPacket("App")
            ' A "(Please select)" entry is always item 0, so index 0 means no add-in chosen.
            ' ToStringName makes the combo show each packet's Description.
            xApp.Value("Description") = "(" & QT("Please select") & ")"
            xApp.ToStringName = "Description"
            setAppType.Items.Add(xApp)

            For Each xApp In xp.SubPackets
                ' Id is copied from Name, the full type name or the placeholder name, for each
                ' entry.
                xApp.Value("Id") = xApp.Value("Name")
                xApp.Value("Description") = QT(xApp.Value("Description"))
                xApp.ToStringName = "Description"
                setAppType.Items.Add(xApp)
            Next
            setAppType.SelectedIndex = 0

            ' Only here does the form become ready, and any LoadCrmConfig call that arrived
            ' earlier is replayed once and then cleared.
            m_CrmReady = True
            If Len(m_CrmPendingId) > 0 Then
                LoadCrmConfig(m_CrmPendingId)
                m_CrmPendingId = ""
            End If
        End If
        Return
DealError:
        DealError(Err.Description & " @ frmConfig.RenderSettingsCrm")
        Resume Next
    End Sub

    Private Sub setAppEnable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles setAppEnable.Click
        On Error GoTo DealError

        ' Whatever the state, the add-in type is locked once the button is pressed.
        setAppType.Enabled = False

        Select Case setAppEnable.Tag
            Case "SET"
                'new
                pnlCRM.Tag = UCase(GetGuid())
                Me.lblPageText.Text = setAppName.Text
                setAppEnable.Text = QT("Disabl&e", True)
                setAppEnable.Tag = "DISABLE"

                SetCrmConfig()

                SetApp(DirectCast(setAppType.SelectedItem, dbPacket), CStr(pnlCRM.Tag))
            ' ENABLE and DISABLE only swap the label and tag and turn the options and test panels
            ' on or off.
            Case "ENABLE"
                setAppEnable.Text = QT("Disabl&e", True)
                setAppEnable.Tag = "DISABLE"
                pnlCRMOptions.Enabled = True
                pnlCRMTest.Enabled = True
            Case "DISABLE"
                setAppEnable.Text = QT("&Enable", True)
                setAppEnable.Tag = "ENABLE"
                pnlCRMOptions.Enabled = False
                pnlCRMTest.Enabled = False
        End Select

        Return
DealError:
        DealError(Err.Description & " @ frmConfig.setAppEnable_Click")
        Resume Next
    End Sub
End Class
