' Shows contact search results in a grid, grouped under header rows that can be collapsed, taken
' from either the company database or one or more address books. Initialize sets the mode and
' clears the grid. For each source it adds a header row and a "Searching" row, then queues
' SearchContacts_Async on the thread pool. Each worker hands its page of contacts back through
' BeginInvoke to SearchContactsResults, which swaps the placeholder for contact rows. The fields
' m_Page, m_Filter, m_Mode and m_Loads are shared by these steps, and every page change goes
' through NavPage's text, which calls Initialize again. Grid mouse handlers toggle groups, open
' contacts, dial numbers and write emails, working from each row's Tag.
Imports UCClient
Imports UCClient.Interfaces
Public Class Contacts
    ''' <summary>
    ''' Column layout read by LoadCustom, as entries separated by ";", each "column name,display
    ''' index,width".
    ''' </summary>
    Public Columns As String = ""
    ''' <summary>
    ''' Device whose contacts are shown in device mode; Nothing in filter mode. ShowAction reuses it
    ''' when a row's DeviceId matches its Id.
    ''' </summary>
    Private m_Device As UCClient.Interfaces.IDeviceContacts = Nothing
    Private m_Filter As dbFilter
    ''' <summary>
    ''' 0 while Initialize resets the page box, so the TextChanged it raises does not start a second
    ''' search; otherwise ModeFilter or ModeDevice, which tells NavPage_TextChanged which Initialize
    ''' to call again.
    ''' </summary>
    Private m_Mode As Integer = 0
    ''' <summary>
    ''' Page being shown, counted from 1, with PageRows contacts on each page; the workers read it
    ''' to choose which slice to keep.
    ''' </summary>
    Private m_Page As Integer = 1
    ''' <summary>
    ''' Location packet whose country codes are copied into every address book search filter; it is
    ''' an empty packet in filter mode.
    ''' </summary>
    Private m_Location As dbPacket = Nothing
    ''' <summary>
    ''' True unless NavPage_TextChanged is re-running Initialize; while it is False, Initialize
    ''' keeps the current page instead of going back to page 1.
    ''' </summary>
    Private m_Reset As Boolean = True
    ''' <summary>
    ''' Counts the searches started, so a result that a later search has overtaken is not shown.
    ''' </summary>
    Private m_Loads As Integer = 0
    ''' <summary>
    ''' The button of the last press on the grid. Mono raises CellContentClick for any button, so a
    ''' right-click that opens the menu would also open the contact or write an email.
    ''' </summary>
    Private m_Button As MouseButtons

    ''' <summary>
    ''' Bold style for group header rows, built in Contacts_Load; its selection colours keep headers
    ''' from looking selected.
    ''' </summary>
    Private StyleGroup As DataGridViewCellStyle
    Private Const ModeFilter As Integer = 1
    Private Const ModeDevice As Integer = 2
    Private Const PageRows As Integer = 25

    ''' <summary>
    ''' Header rows are 28 px high, and contact rows are 20 px for each line of their tallest cell;
    ''' Grid_CellMouseClick uses the 20 px line to work out which number was clicked.
    ''' </summary>
    Private Const RowHeightGroup As Integer = 28
    Private Const RowHeightLine As Integer = 20

    Public Sub Initialize(ByVal Filter As dbFilter)
        Dim Rix As Integer

        ' On any error DealError logs it, and Resume Next carries on with the statement after the
        ' one that failed, so a failed step does not stop the rest of the setup.
        On Error GoTo Failed_Initialize

        If m_Reset Then
            ' Setting the text raises NavPage_TextChanged; with no mode set it reloads nothing, so
            ' only this call searches, with the new filter.
            m_Mode = 0
            NavPage.Text = 1
            m_Page = 1
        End If
        ' Set after the reset block so that the TextChanged raised by setting the text above saw
        ' mode 0.
        m_Mode = ModeFilter
        tsDial.Visible = False
        m_Device = Nothing
        ' An empty packet, so the worker's m_Location check passes but adds no country values.
        m_Location = New dbPacket
        LoadCustom()
        grdResults.Rows.Clear()

        m_Filter = New dbFilter
        ' Gives this control its own dbFilter built from the caller's XML, which page changes
        ' later pass back into Initialize.
        m_Filter.XmlElement = Filter.XmlElement

        'Header
        Rix = grdResults.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, QT("Search results"))
        grdResults.Rows(Rix).Height = RowHeightGroup
        grdResults.Rows(Rix).DefaultCellStyle = StyleGroup
        ' Id "#" matches the sDeviceId that SearchContacts_Async reports for the company query, so
        ' SearchContactsResults finds this header.
        grdResults.Rows(Rix).Tag = New dbValues("Open=Y,Id=#")

        ' Untagged placeholder directly under the header; SearchContactsResults removes the row
        ' after the header and puts the results there.
        Rix = grdResults.Rows.Add(My.Resources.Blank1, My.Resources.Blank1, QT("Searching") & "...")
        grdResults.Rows(Rix).Height = RowHeightLine

        ' A Nothing address book selects the company database query.
        m_Loads += 1
        ' State is a two-item array: the source, then the load number that SearchContactsResults
        ' checks against m_Loads to drop stale results.
        Call Threading.ThreadPool.QueueUserWorkItem(AddressOf SearchContacts_Async, New Object() {Nothing, m_Loads})

Escaping:

        Exit Sub

Failed_Initialize:

        DealError(Err.Description & "  @  Contacts.Initialize")
        Resume Next

    End Sub

    Public Sub Initialize(ByVal Device As IDevice, ByVal Filter As dbFilter)
        Dim sGroupName As String
        Dim xAddressBook As IDeviceContacts
        Dim Rix As Integer

        On Error GoTo Failed_Initialize


        tsDial.Visible = True
        If m_Reset Then
            m_Mode = 0
            NavPage.Text = 1
            m_Page = 1
        End If
        m_Mode = ModeDevice
        m_Device = Device
        LoadCustom()
        grdResults.Rows.Clear()

        If m_Device Is Nothing Then
            m_Device = gDevice
        End If

        ' The country settings always come from gDevice, even when a different device was passed
        ' in.
        m_Location = gDevice.GetProperty("Location")
        grdResults.Rows.Clear()

        m_Filter = New dbFilter
        m_Filter.XmlElement = Filter.XmlElement
        ' Incremented once for the whole search, so every address book worker queued below carries
        ' the same load number and all their results are accepted together.
        m_Loads += 1

        ' The common device stands for all accounts: each address book from AccountManagement gets
        ' its own header, placeholder and worker, and the searches run in parallel and may finish
        ' in any order.
        If UCase(m_Device.GetProperty("ShortName")) = "UCCLIENT.COMMONDEVICE" Then
            For Each xAddressBook In New UCClient.AccountManagement("IDeviceContacts")
                ' Header
                sGroupName = xAddressBook.GetProperty("AbName")
                ' Concatenating with "" turns a Nothing name into an empty string, so a missing
                ' AbName also falls back to Name.
                If Len(sGroupName & "") = 0 Then
                    sGroupName = xAddressBook.GetProperty("Name")
                End If
                If UCase(xAddressBook.GetProperty("ShortName")) = "DEVUC.DEVICE" Then
                    sGroupName = QT("Shared Address Book")
                End If
                Rix = grdResults.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, sGroupName)
                grdResults.Rows(Rix).Height = RowHeightGroup
                grdResults.Rows(Rix).DefaultCellStyle = StyleGroup
                ' The header's Id is the address book Id, which its worker passes back as
                ' sDeviceId so its results land under this header.
                grdResults.Rows(Rix).Tag = New dbValues("Open=Y,Id=" & xAddressBook.Id)

                Rix = grdResults.Rows.Add(My.Resources.Blank1, My.Resources.Blank1, QT("Searching") & "...")
                grdResults.Rows(Rix).Height = RowHeightLine

                Call Threading.ThreadPool.QueueUserWorkItem(AddressOf SearchContacts_Async, New Object() {xAddressBook, m_Loads})
            Next xAddressBook
        Else
            Rix = grdResults.Rows.Add(My.Resources.TreeOpen, My.Resources.Blank1, QT("Search results"))
            grdResults.Rows(Rix).Height = RowHeightGroup
            grdResults.Rows(Rix).DefaultCellStyle = StyleGroup
            grdResults.Rows(Rix).Tag = New dbValues("Open=Y,Id=" & m_Device.Id)

            Rix = grdResults.Rows.Add(My.Resources.Blank1, My.Resources.Blank1, QT("Searching") & "...")
            grdResults.Rows(Rix).Height = RowHeightLine

            Call Threading.ThreadPool.QueueUserWorkItem(AddressOf SearchContacts_Async, New Object() {m_Device, m_Loads})
        End If

Escaping:

        Exit Sub

Failed_Initialize:

        DealError(Err.Description & "  @  Contacts.Initialize2")
        Resume Next

    End Sub

    Private Delegate Sub Delegate_SearchContactsResults(sDeviceId As String, xResults As dbPacket, nLoad As Integer)
    ''' <summary>
    ''' Runs on a thread-pool thread. It must not touch the grid, so it only builds a dbPacket of
    ''' contacts and posts it to SearchContactsResults on the UI thread. Several copies may run at
    ''' once, one for each address book.
    ''' </summary>
    Private Sub SearchContacts_Async(State As Object)

        On Error GoTo Failed_SearchContacts_Async

        Dim xResult As dbResult
        Dim xResults As dbPacket = Nothing
        Dim xContact As dbPacket
        ' "#" is kept for the company query and matches the Id of the header that Initialize added
        ' for it.
        Dim sDeviceId As String = "#"

        Dim xAddressBook As IDeviceContacts = State(0)
        If m_Page <= 0 Then
            m_Page = 1
        End If

        If xAddressBook Is Nothing Then
            ' The company database pages on the server: PageNo and MaxRows ask for page m_Page of
            ' 25 rows, sorted by DisplayName.
            xResult = gSession.dbGet("COMPANY", m_Filter, Nothing, New dbSorts("DisplayName"), New dbOptions("PageNo=" & m_Page & ",MaxRows=" & PageRows))
            xResults = xResult.Entities.Packet

        Else
            sDeviceId = xAddressBook.Id

            If m_Filter Is Nothing Then
                m_Filter = New dbFilter
            End If

            ' Address books are asked for every row up to the end of the page, and the loop below
            ' keeps only the last 25. Page 3 asks for 75 rows and keeps indexes 50 to 74. Each
            ' worker sets these on its own copy, as several may run at once.
            Dim xFilter As dbPacket = m_Filter.Clone
            xFilter.Value("MaxRows") = m_Page * PageRows
            xFilter.Value("Origin") = "AB"
            If (m_Location IsNot Nothing) Then
                xFilter.Value("CountryCallingCode") = m_Location.Value("Country\Code")
                xFilter.Value("CountryCode") = m_Location.Value("Country\CountryCode")
                xFilter.Value("LanguageCode") = m_Location.Value("Country\LanguageCode")
            End If
            xResult = xAddressBook.Search("Contact", xFilter)
            ' A dbResult built with "FAILURE" replaces Nothing, so the loop below has a result to
            ' walk.
            If xResult Is Nothing Then
                xResult = New dbResult("FAILURE")
            End If

            xResults = New dbPacket
            Dim i As Integer = 0
            For Each xContact In xResult.Entities
                If i >= (m_Page - 1) * PageRows And i <= m_Page * PageRows - 1 Then
                    ' Address book contacts get their DisplayName here, because the grid's name
                    ' column and its tooltip read that value.
                    xContact.Value("DisplayName") = GetDisplayName(xContact)
                    xResults.Append(xContact)
                End If
                i += 1
            Next
        End If

        ' BeginInvoke queues SearchContactsResults on the control's UI thread and returns at once,
        ' passing the load number from State(1).
        Me.BeginInvoke(New Delegate_SearchContactsResults(AddressOf SearchContactsResults), sDeviceId, xResults, State(1))

Escaping:

        Exit Sub

Failed_SearchContacts_Async:

        DealError(Err.Description & "  @  Contacts.SearchContacts_Async")
        Resume Next

    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It drops results from an older search, finds the header whose tag Id
    ''' equals sDeviceId, removes the placeholder below it, and inserts one row per contact followed
    ''' by a hidden, untagged row.
    ''' </summary>
    Private Sub SearchContactsResults(ByVal sDeviceId As String, ByVal xResults As dbPacket, ByVal nLoad As Integer)
        Dim i As Integer
        Dim Images As Image

        On Error GoTo Failed_SearchContactsResults

        ' A newer Initialize has raised m_Loads since this search was queued, so these rows belong
        ' to a grid that has since been cleared.
        If nLoad <> m_Loads Then Exit Sub
        Images = My.Resources.Blank1

        SyncLock grdResults
            For i = 0 To grdResults.RowCount - 1
                Dim xTag As dbPacket = grdResults.Rows(i).Tag
                If xTag Is Nothing Then
                    Continue For
                End If

                ' Rows without a tag are skipped. If no header matches, i ends at RowCount and the
                ' results are dropped.
                If xTag.Id = sDeviceId Then Exit For
            Next

            If i >= grdResults.RowCount Then
                Exit Sub
            End If

            ' The placeholder is always the row right after the header, and each contact is
            ' inserted at the growing index i, so the contacts keep their order.
            i += 1
            grdResults.Rows.RemoveAt(i)
            If xResults.Count = 0 Then
                ' An empty first page means nothing matched; an empty later page means paging went
                ' past the end.
                grdResults.Rows.Insert(i, My.Resources.Blank1, My.Resources.Blank1, QT(IIf(m_Page = 1, "(Not found)", "(No more entries)")))
                grdResults.Rows(i).Height = RowHeightLine
            End If

            Dim xContact As dbPacket
            Dim xTelephone As dbPacket
            Dim xDkey As dbPacket
            Dim sDials As String
            Dim iNoDials As Integer
            Dim iMaxDials As Integer
            Dim xAddresses As dbPacket
            Dim xAddress As dbPacket
            Dim sAddresses As String
            Dim sEmail As String

            For Each xContact In xResults.SubPackets
                ' Records which source the contact came from, for ShowAction to find the device
                ' that can open it.
                xContact.Value("DeviceId") = sDeviceId

                'Dial numbers
                xTelephone = xContact.SubPacket("Telephone")
                sDials = ""
                iMaxDials = 1
                iNoDials = 0
                ' Each non-empty number becomes one line of the number cell and is stored as
                ' Dial1, Dial2 and so on, in order; the context menu and column clicks look up
                ' these keys.
                For Each xDkey In xTelephone.SubPackets
                    If Len(xDkey.ToString) > 0 Then
                        sDials &= vbCrLf & xDkey.ToString
                        iNoDials += 1
                        xContact.Value("Dial" & iNoDials) = xDkey.ToString
                    End If
                Next xDkey
                ' iMaxDials starts at 1, so a contact with no numbers and no addresses still gets
                ' one 20 px line.
                iMaxDials = Math.Max(iMaxDials, iNoDials)

                'Addresses
                iNoDials = 0

                xAddresses = xContact.SubPacket("Address")
                sAddresses = ""
                For Each xAddress In xAddresses.SubPackets
                    ' A Town is shown when present; otherwise the whole text of the address is
                    ' used.
                    If Len(xAddress.Value("Town")) > 0 Then
                        sAddresses &= vbCrLf & xAddress.Value("Town")
                        iNoDials += 1
                    ElseIf Len(xAddress.InnerText) > 0 Then
                        sAddresses &= vbCrLf & xAddress.InnerText
                        iNoDials += 1
                    End If
                Next xAddress
                iMaxDials = Math.Max(iMaxDials, iNoDials)

                ' Each line was added with a leading CRLF, so Mid from the third character drops
                ' the first one: CRLF "555" CRLF "666" becomes "555" CRLF "666".
                sDials = Mid(sDials, 3)
                sAddresses = Mid(sAddresses, 3)

                sEmail = xContact.Value("Email")
                If xContact.HasValue("Email2") Then
                    sEmail &= vbCrLf & xContact.Value("Email2")
                End If
                grdResults.Rows.Insert(i, Images, My.Resources.Blank1, xContact.Value("DisplayName"), sDials, sEmail, sAddresses)
                grdResults.Rows(i).Cells(2).ToolTipText = xContact.Value("DisplayName")
                ' For example, 3 numbers and 2 addresses give iMaxDials 3 and a 60 px row, which
                ' lines up with the 20 px step Grid_CellMouseClick uses.
                grdResults.Rows(i).Height = RowHeightLine * iMaxDials
                ' The contact packet itself becomes the row tag; the click, menu and ShowAction
                ' handlers read Dial, Email, Id and DeviceId from it.
                grdResults.Rows(i).Tag = xContact

                i += 1
            Next xContact

            ' Hidden, untagged row after the group's contacts.
            grdResults.Rows.Insert(i, My.Resources.Blank1, My.Resources.Blank1, "")
            grdResults.Rows(i).Visible = False
        End SyncLock

Escaping:

        Exit Sub

Failed_SearchContactsResults:

        DealError(Err.Description & "  @  Contacts.SearchContactsResults")
        Resume Next

    End Sub

    Private Sub Nav_Click(sender As System.Object, e As System.EventArgs) Handles NavLeft.Click, NavRight.Click

        On Error GoTo Failed_Nav_Click

        ' Moves one page by button name. Going left from page 1 gives 0, which NavPage_TextChanged
        ' sets back to 1.
        If sender.name = "NavLeft" Then
            NavPage.Text = Val(NavPage.Text) - 1
        Else
            NavPage.Text = Val(NavPage.Text) + 1
        End If

Escaping:

        Exit Sub

Failed_Nav_Click:

        DealError(Err.Description & " @ Contacts.Nav_Click")
        Resume Next

    End Sub

    ''' <summary>
    ''' Every page change comes through here. The page box's text is the page number, and a change
    ''' re-runs the Initialize overload for the current mode with the stored filter and device.
    ''' </summary>
    Private Sub NavPage_TextChanged(sender As System.Object, e As System.EventArgs) Handles NavPage.TextChanged

        On Error GoTo Failed_NavPage_TextChanged

        Dim xResult As New dbResult

        ' Val gives 0 for text that is not a number, so anything below 1 becomes 1. Setting the
        ' text raises this handler again, and that second call does the reload.
        If Val(NavPage.Text) < 1 Then
            NavPage.Text = 1
            Exit Sub
        End If
        ' Mono raises TextChanged twice when the text is set in code, first with the old text:
        ' that page is the one already shown.
        If Val(NavPage.Text) = m_Page Then Exit Sub
        ' m_Page is set before Initialize because the workers read it for their slice.
        m_Page = Val(NavPage.Text)
        ' Keeps Initialize from resetting the page to 1 on the way in; it is set back to True once
        ' the reload has been started.
        m_Reset = False
        Select Case m_Mode
            Case ModeDevice
                Initialize(m_Device, m_Filter)
            Case ModeFilter
                Initialize(m_Filter)
        End Select

        m_Reset = True

Escaping:

        Exit Sub

Failed_NavPage_TextChanged:

        DealError(Err.Description & " @ Contacts.NavPage_TextChanged")
        Resume Next

    End Sub

    ''' <summary>
    ''' Opens a contact through the device it came from, using the DeviceId and Id stored on the
    ''' row; if either is empty or the device cannot be found, the user gets a message instead.
    ''' </summary>
    Private Sub ShowAction(ByVal xRow As dbPacket)
        Dim xDevice As IDeviceContacts
        Dim sDeviceId, sId As String

        On Error GoTo Failed_ShowAction

        sDeviceId = xRow.Value("DeviceId")
        sId = xRow.Value("Id")

        If Len(sDeviceId) = 0 Or Len(sId) = 0 Then
            GoTo Not_Shown
        End If

        ' The current device is reused when its Id matches; any other Id is looked up through
        ' AccountManagementGlobal, which covers rows from the separate address books in common
        ' device mode.
        If m_Device IsNot Nothing AndAlso sDeviceId = m_Device.Id Then
            xDevice = m_Device
        Else
            xDevice = AccountManagementGlobal.GetDevice(sDeviceId)
        End If
        If xDevice Is Nothing Then
            GoTo Not_Shown
        End If

        xDevice.DoAction("ShowContact", sId)

Escaping:

        Exit Sub

Not_Shown:

        MsgBox(QT("Could not show contact"))
        ' Goes back to the exit label so the error handler below is not run.
        GoTo Escaping

Failed_ShowAction:

        DealError(Err.Description & "  @  ShowAction")
        Resume Next

    End Sub

    ''' <summary>
    ''' Top-level context menu items. The row comes from mnuContext.Tag, set on right-click.
    ''' Clicking Dial itself calls the contact's first number, Dial1.
    ''' </summary>
    Private Sub ts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsDial.Click, tsShowContact.Click

        On Error GoTo Failed_ts_Click

        Dim xRow As dbPacket = mnuContext.Tag
        If (xRow Is Nothing) Then
            GoTo Escaping
        End If

        Select Case UCase(sender.name)
            Case "TSDIAL"
                CType(FenviLor.gDevice, IDeviceTelephony).MakeCall(xRow.Value("Dial1"))

            Case "TSSHOWCONTACT"
                ShowAction(xRow)

        End Select

Escaping:

        Exit Sub

Failed_ts_Click:

        DealError(Err.Description & "  @  ts_Click")
        Resume Next

    End Sub

    ''' <summary>
    ''' Handler for the Dial sub-items built on right-click. A ToolStripItem's ToString returns its
    ''' Text, which is the number.
    ''' </summary>
    Private Sub tsDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sNumber As String

        On Error GoTo Failed_tsDial_Click

        sNumber = sender.ToString

        CType(FenviLor.gDevice, IDeviceTelephony).MakeCall(sNumber)

Escaping:

        Exit Sub

Failed_tsDial_Click:

        DealError(Err.Description & "  @  tsDial_Click")
        Resume Next

    End Sub

    ''' <summary>
    ''' Handler for the Email sub-item; its text is the address, opened with the system's mailto
    ''' handler.
    ''' </summary>
    Private Sub tsEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim sAddress As String

        On Error GoTo Failed_tsEmail_Click

        sAddress = sender.ToString

        If Len(sAddress) > 0 Then
            System.Diagnostics.Process.Start("mailto:" & sAddress)
        End If

Escaping:

        Exit Sub

Failed_tsEmail_Click:

        DealError(Err.Description & "  @  tsEmail_Click")
        Resume Next

    End Sub

    Private Sub grdResults_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdResults.CellDoubleClick

        On Error GoTo Failed_grdResults_CellDoubleClick

        If e.RowIndex < 0 Then
            GoTo Escaping
        End If

        Dim xRow As dbPacket = grdResults.Rows(e.RowIndex).Tag
        If xRow Is Nothing Then
            GoTo Escaping
        End If

        ' Only contact rows open a contact; a tag with an Open value is a group header.
        If Len(xRow.Value("Open")) > 0 Then
            GoTo Escaping
        End If

        ShowAction(xRow)

Escaping:

        Exit Sub

Failed_grdResults_CellDoubleClick:

        DealError(Err.Description & "  @  grdResults_CellDoubleClick")
        Resume Next

    End Sub


    ''' <summary>
    ''' Swaps the header's tree icon for its highlighted form while the pointer is over columns 0 to
    ''' 2. Rows whose Open value is neither "Y" nor "N", such as contacts, stay as they are.
    ''' </summary>
    Private Sub Grid_CellMouseEnter(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdResults.CellMouseEnter

        On Error GoTo Failed_Grid_CellMouseEnter

        If e.RowIndex < 0 Then
            GoTo Escaping
        End If

        Dim xRow As dbPacket = grdResults.Rows(e.RowIndex).Tag
        If xRow Is Nothing Then
            GoTo Escaping
        End If

        Select Case e.ColumnIndex
            Case 0
                ' Columns 0 and 1 jump into the column 2 branch so all three share one piece of
                ' code.
                GoTo Toggle_Row

            Case 1
                GoTo Toggle_Row

            Case 2
Toggle_Row:
                If (Not xRow Is Nothing) Then
                    If xRow.Value("Open") = "Y" Then
                        grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeOpenHi
                    ElseIf xRow.Value("Open") = "N" Then
                        grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeClosedHi
                    End If
                End If

        End Select

Escaping:

        Exit Sub

Failed_Grid_CellMouseEnter:

        DealError(Err.Description & "  @  Grid_CellMouseEnter")
        Resume Next

    End Sub

    ''' <summary>
    ''' Undoes Grid_CellMouseEnter by putting back the plain tree icon on header rows.
    ''' </summary>
    Private Sub Grid_CellMouseLeave(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdResults.CellMouseLeave

        On Error GoTo Failed_Grid_CellMouseLeave

        If e.RowIndex < 0 Then
            GoTo Escaping
        End If

        Dim xRow As dbPacket = grdResults.Rows(e.RowIndex).Tag
        If xRow Is Nothing Then
            GoTo Escaping
        End If

        Select Case e.ColumnIndex
            Case 0
                GoTo Toggle_Row

            Case 1
                GoTo Toggle_Row

            Case 2
Toggle_Row:
                If xRow.Value("Open") = "Y" Then
                    grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeOpen
                ElseIf xRow.Value("Open") = "N" Then
                    grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeClosed
                End If
        End Select

Escaping:

        Exit Sub

Failed_Grid_CellMouseLeave:

        DealError(Err.Description & "  @  Grid_CellMouseLeave")
        Resume Next

    End Sub

    Public Sub Translate()

        On Error GoTo Failed_Translate

        ' Translates the control itself, the Navigation strip and the context menu.
        Call FenviLor.Translate(Me)
        Call FenviLor.Translate(Navigation)
        Call FenviLor.Translate(mnuContext)

Escaping:

        Exit Sub

Failed_Translate:

        DealError(Err.Description & "  @  Contacts.Translate")
        Resume Next

    End Sub

    Private Sub Contacts_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        On Error GoTo Failed_Load

        ' Copies the grid's default style so the header rows keep its font family and colours,
        ' adding bold text and bottom alignment.
        StyleGroup = New DataGridViewCellStyle(grdResults.DefaultCellStyle)
        StyleGroup.Font = New Font(StyleGroup.Font, FontStyle.Bold)
        StyleGroup.SelectionBackColor = Color.White
        StyleGroup.SelectionForeColor = Color.Black
        StyleGroup.Alignment = DataGridViewContentAlignment.BottomLeft

        grdResults.Rows.Clear()

Escaping:

        Exit Sub

Failed_Load:

        DealError(Err.Description & "  @  Contacts.Load")
        Resume Next

    End Sub

    ''' <summary>
    ''' A left click on a header's icon or name (columns 0 or 2) toggles its group. A left click on
    ''' the number column dials the line clicked. A right click builds and shows the context menu
    ''' for a contact row.
    ''' </summary>
    Private Sub Grid_CellMouseClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdResults.CellMouseClick

        On Error GoTo Failed_Grid_CellMouseClick

        Dim Rix As Integer
        Dim State As Boolean
        Dim Number As String
        Dim xRow As dbPacket

        Const ColAddress As Integer = 1
        Const ColNumber As Integer = 3

        If (e.RowIndex < 0) Then GoTo Escaping

        If e.Button = Windows.Forms.MouseButtons.Left Then
            xRow = grdResults.Rows(e.RowIndex).Tag
            If xRow Is Nothing Then
                GoTo Escaping
            End If

            Select Case e.ColumnIndex
                Case 0, 2
                    If xRow.Value("Open") = "Y" Then
                        ' The icons shown are the highlighted ones, because the pointer is over
                        ' the cell.
                        grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeClosedHi
                        xRow.Value("Open") = "N"
                        State = False
                    ElseIf xRow.Value("Open") = "N" Then
                        grdResults.Rows(e.RowIndex).Cells(0).Value = My.Resources.TreeOpenHi
                        xRow.Value("Open") = "Y"
                        State = True
                    Else
                        GoTo Escaping
                    End If

                    ' Shows or hides each following row until the next tag that holds an Open
                    ' value other than the "@@@" fallback, which is the next group's header.
                    ' Untagged placeholder and hidden rows are switched as well.
                    For Rix = e.RowIndex + 1 To grdResults.RowCount - 1
                        xRow = grdResults.Rows(Rix).Tag
                        If Not xRow Is Nothing Then
                            If xRow.Value("Open", "@@@") <> "@@@" Then
                                GoTo Escaping
                            End If
                        End If

                        grdResults.Rows(Rix).Visible = State
                    Next Rix

                Case ColAddress

                Case ColNumber
                    ' e.Y is measured inside the cell, and each number takes a 20 px line. A click
                    ' at Y=25 gives Int(1.25)+1 = 2, so Dial2 is called.
                    Rix = Int(e.Y / RowHeightLine) + 1
                    Number = xRow.Value("Dial" & Rix)
                    If Len(Number) > 0 Then
                        CType(FenviLor.gDevice, IDeviceTelephony).MakeCall(Number)
                    End If
            End Select

        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            grdResults.Rows(e.RowIndex).Selected = True

            Dim CellDisplay As Rectangle = grdResults.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, True)
            xRow = grdResults.Rows(e.RowIndex).Tag
            ' Placeholder, spacer and "not found" rows have no tag and no menu.
            If xRow Is Nothing Then
                GoTo Escaping
            End If

            mnuContext.Tag = xRow

            tsDial.DropDownItems.Clear()
            ' Only Dial1 to Dial10 are offered, even if the contact has more numbers.
            For Rix = 1 To 10
                Number = xRow.Value("Dial" & Rix)
                If Len(Number) > 0 Then
                    tsDial.DropDownItems.Add(Number, My.Resources.Dial16, AddressOf tsDial_Click)
                End If
            Next Rix

            If tsDial.DropDownItems.Count = 0 Then
                tsDial.DropDownItems.Add(QT("(None)"))
            End If

            ' Only the first Email is offered here, not Email2.
            Dim Email As String = xRow.Value("Email")
            tsEmail.DropDownItems.Clear()
            If Len(Email) = 0 Then
                tsEmail.DropDownItems.Add(QT("(None)"))
            Else
                tsEmail.DropDownItems.Add(Email, My.Resources.Email16, AddressOf tsEmail_Click)
            End If

            ' Opens at the pointer, 14 px above it, relative to the grid.
            mnuContext.Show(grdResults, New Point(CellDisplay.Left + e.X, CellDisplay.Top + e.Y - 14), ToolStripDropDownDirection.Right)

        End If
Escaping:

        Exit Sub

Failed_Grid_CellMouseClick:

        DealError(Err.Description & " @ Contacts.Grid_CellMouseClick")
        Resume Next

    End Sub

    Private Sub grdResults_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdResults.CellMouseDown
        ' Stores the button for grdResults_CellContentClick, whose event args carry no mouse
        ' button.
        m_Button = e.Button
    End Sub

    Private Sub grdResults_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdResults.CellContentClick

        Dim xRow As dbPacket
        Dim Email As String

        On Error GoTo Failed_grdResults_CellContentClick

        ' A right click only opens the menu, handled in Grid_CellMouseClick.
        If e.RowIndex < 0 OrElse m_Button = MouseButtons.Right Then GoTo Escaping

        xRow = grdResults.Rows(e.RowIndex).Tag
        If xRow Is Nothing Then
            GoTo Escaping
        End If

        Select Case e.ColumnIndex
            Case 2
                If Len(xRow.Value("Open")) > 0 Then
                    GoTo Escaping
                End If

                ShowAction(xRow)
                GoTo Escaping

            ' Dialling from the number column is done in Grid_CellMouseClick, where the click's Y
            ' position picks the line.
            Case 3

            Case 4
                ' Only the first Email is opened, even when the cell also shows Email2.
                Email = xRow.Value("Email")
                If Len(Email) > 0 Then
                    System.Diagnostics.Process.Start("mailto:" & Email)
                End If

                GoTo Escaping
        End Select

Escaping:

        Exit Sub

Failed_grdResults_CellContentClick:

        DealError(Err.Description & "  @  Contacts.grdResults_CellContentClick")
        Resume Next

    End Sub

    ''' <summary>
    ''' Applies the Columns layout to the grid; it is called from both Initialize overloads. Unknown
    ''' column names and empty entries are skipped.
    ''' </summary>
    Public Sub LoadCustom()
        Dim xColumn As DataGridViewColumn
        Dim aCustom() As String

        On Error GoTo Failed_LoadCustom

        For Each sColumn As String In Columns.Split(";")
            If Len(sColumn) = 0 Then Continue For
            aCustom = sColumn.Split(",")

            xColumn = grdResults.Columns(aCustom(0))
            If xColumn Is Nothing Then Continue For

            ' Widths below 10 are raised to 10: "Name,0,5" gives width 10 and leaves the display
            ' order unchanged.
            xColumn.Width = Math.Max(Val(aCustom(2)), 10)
            If Val(aCustom(1)) > 0 Then
                xColumn.DisplayIndex = Val(aCustom(1))
            End If
        Next
Escaping:

        Exit Sub

Failed_LoadCustom:

        DealError(Err.Description & " @ Contacts.LoadCustom")
        Resume Next

    End Sub
End Class
