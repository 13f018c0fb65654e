' Keeps the presence grid's layout across sessions, and also dials from the grid or the search
' box. LoadCustom reads view, sort, group, bottom and column settings, either from Presence.xml
' under the user's application data folder or from the session's CUSTOMPRESENCE EXTRADATA record.
' It then sets the menu checks, applies the column layout and rebuilds the column menu. Column
' resizes, column reorders and column-menu clicks each call SaveCustom, which writes the current
' layout back to the same store. m_NoSave stops LoadCustom's own grid changes from being saved
' while the layout is only partly applied.
Option Explicit On
Option Compare Binary
Imports UCClient

Partial Public Class PresenceList
    Inherits System.Windows.Forms.UserControl

    Public Delegate Sub Delegate_AddPeer(ByVal sId As String)
    Private Delegate Sub Delegate_Devices_Added(ByVal sEntityId As String, ByVal EntityOrPeer As dbPacket)
    Private Delegate Sub Delegate_PendingEvent(ByVal Result As dbResult)
    Public Delegate Sub DoActionEventHandler(ByVal sAction As String, ByVal xValues As dbPacket)

    ''' <summary>
    ''' Orders grid rows by the value in their first cell, then breaks ties with the cell in the
    ''' column named by the sort key when one was given; rows equal on both return 0.
    ''' </summary>
    Private Class PresenceComparer
        Implements System.Collections.IComparer

        Private m_Group As String = ""
        Private m_Sort As String = ""

        Public Sub New(ByVal _Group As String, ByVal _Sort As String)
            m_Group = _Group
            m_Sort = _Sort
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            On Error GoTo ErrHand

            Dim dgRow1 As DataGridViewRow = DirectCast(x, DataGridViewRow)
            Dim dgRow2 As DataGridViewRow = DirectCast(y, DataGridViewRow)

            ' Cell values are Object, so these comparisons are late-bound and follow the runtime
            ' types of the two values.
            If dgRow1.Cells(0).Value < dgRow2.Cells(0).Value Then Return -1
            If dgRow1.Cells(0).Value > dgRow2.Cells(0).Value Then Return 1

            If Len(m_Sort) > 0 Then
                If dgRow1.Cells(m_Sort).Value < dgRow2.Cells(m_Sort).Value Then Return -1
                If dgRow1.Cells(m_Sort).Value > dgRow2.Cells(m_Sort).Value Then Return 1
            End If
            Return 0
ErrHand:
            DealError(Err.Description & "  @  PresenceComparer.Compare")
            Resume Next
        End Function

    End Class

#Region " Custom Columns "

    ''' <summary>
    ''' Loads the stored settings, falling back to defaults for any missing entry, and applies them
    ''' to the menus and grid columns.
    ''' </summary>
    Public Sub LoadCustom()
        On Error GoTo ErrHand
        Dim Col As DataGridViewColumn
        Dim dbR As dbResult
        Dim sParts As String()
        ' Starts from the Columns property, so that layout is used when the stored settings have
        ' no Columns entry.
        Dim strColumns As String = Columns
        Dim tsSub As ToolStripMenuItem
        Dim dbP As dbPacket

        If m_FirstParty Then
            Dim sCfgFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Presence.xml"
            Dim sXml As String = ""
            If Exist(sCfgFile) Then sXml = My.Computer.FileSystem.ReadAllText(sCfgFile)
            dbP = UCDatabase.StringToPacket(sXml)
        Else
            ' The record is chosen by the signed-in user (type US), or else by the first account
            ' (type XX); SaveCustom uses the same filters, so the two must change together.
            If gSession IsNot Nothing AndAlso gSession.Connected Then
                If gSession.User IsNot Nothing Then
                    dbR = gSession.dbGet("EXTRADATA", New dbFilter("EntityId=" & gSession.User.Id & ",EntityType=US,Type=CUSTOMPRESENCE"))
                Else
                    dbR = gSession.dbGet("EXTRADATA", New dbFilter("EntityId=" & gAccounts(0).Id & ",EntityType=XX,Type=CUSTOMPRESENCE"))
                End If
                dbP = dbR.FirstEntity
            Else
                ' With no connected session every Value call below returns its default, and the
                ' custom view menu item is hidden.
                dbP = New dbPacket()
                mnuViewCustom.Visible = False
            End If
        End If
        m_CustomIds = CStr(dbP.Value("Ids", Nothing))

        strColumns = CStr(dbP.Value("Columns", strColumns))
        ' A view of LAST means "restore the stored view", defaulting to EXTENSION.
        If m_View = "LAST" Then m_View = CStr(dbP.Value("View", "EXTENSION"))

        ' Uppercased so the menu checks below match whatever case was stored.
        m_Sort = UCase(dbP.Value("Sort", "COLCURRENTTEL"))
        m_Group = UCase(dbP.Value("Group", ""))

        ' Bottom is stored as "1" or "0" and cast straight to CheckState; the default "1" gives
        ' Checked.
        BottomToolStripMenuItem.CheckState = CType(CInt(dbP.Value("Bottom", "1")), System.Windows.Forms.CheckState)

        mnuViewExts.Checked = (m_View = "EXTENSION")
        mnuViewUsers.Checked = (m_View = "USER")
        ' Any view other than the two built-in ones counts as custom.
        mnuViewCustom.Checked = Not (mnuViewExts.Checked Or mnuViewUsers.Checked)

        mnuSortDept.Checked = (m_Sort = "COLDEPARTMENT")
        mnuSortDirection.Checked = (m_Sort = "COLDIRECTION")
        mnuSortName.Checked = (m_Sort = "COLNAME")
        mnuSortState.Checked = (m_Sort = "COLSTATE")
        mnuSortTel.Checked = (m_Sort = "COLCURRENTTEL")
        mnuSortAgentState.Checked = (m_Sort = "COLAGENTSTATE")
        ' User state is the fallback: any sort value not listed above checks it.
        mnuSortUserState.Checked = Not (mnuSortDept.Checked Or mnuSortDirection.Checked Or mnuSortName.Checked Or mnuSortState.Checked Or mnuSortTel.Checked Or mnuSortAgentState.Checked)

        mnuGroupDept.Checked = (m_Group = "COLDEPARTMENT")
        mnuGroupDirection.Checked = (m_Group = "COLDIRECTION")
        mnuGroupState.Checked = (m_Group = "COLSTATE")
        mnuGroupUserState.Checked = (m_Group = "COLUSERSTATE")
        mnuGroupAgentState.Checked = (m_Group = "COLAGENTSTATE")
        mnuGroupNone.Checked = Not (mnuGroupDept.Checked Or mnuGroupDirection.Checked Or mnuGroupState.Checked Or mnuGroupUserState.Checked Or mnuGroupAgentState.Checked)

        ' Setting widths and display indexes below raises grid events that call SaveCustom, and
        ' this flag makes those calls return without saving.
        m_NoSave = True

        ' Each entry is "Name,DisplayIndex,Width", as SaveCustom writes it. For example,
        ' "colState,3,-1" hides the column and moves it to index 3, and "colName,2,4" sets width
        ' 10, because widths are clamped to at least 10. A width of -2 shows the column and keeps
        ' its width. Entries naming no existing column are skipped.
        For Each sEntry As String In strColumns.Split(";"c)
            If Len(sEntry) = 0 Then Continue For
            sParts = sEntry.Split(","c)
            Col = Grid.Columns(sParts(0))
            If Col Is Nothing Then Continue For
            If Val(sParts(2)) = -1 Then
                Col.Visible = False
            ElseIf Val(sParts(2)) = -2 Then
                Col.Visible = True
            Else
                Col.Width = CInt(Math.Max(Val(sParts(2)), 10))
            End If
            ' Only indexes above 0 are applied, so a stored index of 0 leaves the column where it
            ' is.
            If Val(sParts(1)) > 0 Then Col.DisplayIndex = CInt(Val(sParts(1)))
        Next

        ' Rebuilds the column menu with one item per column that has a header; the Tag holds the
        ' column name that tsColumn_Click looks up.
        mnuColumns.Items.Clear()
        For Each Col In Grid.Columns
            If Len(Col.HeaderText) Then
                tsSub = New ToolStripMenuItem(Col.HeaderText)
                tsSub.Tag = Col.Name
                AddHandler tsSub.Click, AddressOf tsColumn_Click
                tsSub.Checked = Col.Visible
                mnuColumns.Items.Add(tsSub)
            End If
        Next

        PresenceList_Resize(Nothing, Nothing)

        m_NoSave = False
        Exit Sub
ErrHand:
        DealError(Err.Description & " @ PresenceList.LoadCustom")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds a settings packet from the current state and writes it to the file or to the session
    ''' record LoadCustom reads from.
    ''' </summary>
    Public Sub SaveCustom()
        On Error GoTo ErrHand
        Static n As Integer
        Dim strColumns As String
        Dim dbR As dbResult
        Dim dbP As dbValues = New dbValues
        Dim sCfgFile As String

        strColumns = ""

        ' Skips saving while LoadCustom is still applying a layout.
        If m_NoSave Then Exit Sub

        n += 1

        For iCaptionIndex As Integer = 0 To Grid.ColumnCount - 1
            ' Hidden columns are written with width -1, so LoadCustom hides them again; visible
            ' columns store their real width, for example "colName,0,150;".
            strColumns &= Grid.Columns(iCaptionIndex).Name & "," & CStr(Grid.Columns(iCaptionIndex).DisplayIndex) & "," & IIf(Grid.Columns(iCaptionIndex).Visible, Grid.Columns(iCaptionIndex).Width, -1) & ";"
        Next

        ' Ids are written back unchanged from what LoadCustom read.
        dbP.Add("Ids", m_CustomIds)
        dbP.Value("View", True) = m_View
        dbP.Value("Sort", True) = m_Sort
        dbP.Value("Group", True) = m_Group
        dbP.Value("Columns", True) = strColumns
        dbP.Value("Bottom", True) = IIf(BottomToolStripMenuItem.CheckState = CheckState.Checked, "1", "0")

        If m_FirstParty Then
            sCfgFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName & "\Presence.xml"
            ' Creates the application folder first so the file write has a folder to go into.
            If Not Exist(sCfgFile) Then
                IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & gAppName)
            End If
            My.Computer.FileSystem.WriteAllText(sCfgFile, dbP.OuterXml, False)
        Else
            ' Without a connected session nothing is saved.
            If gSession Is Nothing Then Exit Sub
            If Not gSession.Connected Then Exit Sub
            If gSession.User IsNot Nothing Then
                dbR = gSession.dbSet("EXTRADATA", New dbFilter("EntityId=" & gSession.User.Id & ",EntityType=US,Type=CUSTOMPRESENCE"), dbP, New dbOptions("CanCreate"))
            Else
                dbR = gSession.dbSet("EXTRADATA", New dbFilter("EntityId=" & gAccounts(0).Id & ",EntityType=XX,Type=CUSTOMPRESENCE"), dbP, New dbOptions("CanCreate"))
            End If
        End If

        Exit Sub
ErrHand:
        DealError(Err.Description & " @ PresenceList.SaveCustom")
        Resume Next
    End Sub

    ''' <summary>
    ''' Flips the menu item's check and the matching column's visibility through late-bound calls on
    ''' the sender, then saves. A visibility change raises neither grid event that saves, so the
    ''' save is done here.
    ''' </summary>
    Private Sub tsColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo ErrHand

        sender.checked = Not sender.checked
        Grid.Columns.Item(sender.tag).visible = sender.checked

        SaveCustom()
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.tsColumn_Click")
        Resume Next
    End Sub

#End Region

    ''' <summary>
    ''' Passes the control, its tool strips and its context menu to FenviLor.Translate, then
    ''' translates the search box text on its own.
    ''' </summary>
    Public Sub Translate()
        On Error GoTo ErrHand
        FenviLor.Translate(Me)

        FenviLor.Translate(tsActions)
        FenviLor.Translate(Toolbar)
        FenviLor.Translate(mnuContext)

        tsSearch.Text = FenviLor.Translate(tsSearch.Text, False, "", "")
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.Translate")
        Resume Next
    End Sub

    ''' <summary>
    ''' Picks a number to dial and either transfers the active call to it or places a new call.
    ''' </summary>
    Private Sub btnDial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDial.Click
        On Error GoTo ErrHand
        Dim sTel As String = ""

        If m_DeviceT IsNot Nothing Then
            ' Search text that DigitsOnly leaves unchanged is dialed as typed, even when a row is
            ' selected.
            If Len(tsSearch.Text) > 0 AndAlso (DigitsOnly(tsSearch.Text, False) = tsSearch.Text) Then
                sTel = tsSearch.Text
            ElseIf Grid.SelectedRows.Count = 0 Then
                If Len(DigitsOnly(tsSearch.Text, False)) > 0 Then
                    sTel = tsSearch.Text
                End If
            Else
                Dim dbRow As dbPacket = Nothing
                If Grid.SelectedRows.Count = 0 Then Exit Sub
                ' If the selected row is hidden, for example by a filter, the first visible row is
                ' used instead.
                If Grid.SelectedRows(0).Visible = False Then
                    For i As Integer = 0 To Grid.Rows.Count - 1
                        If Grid.Rows(i).Visible = True Then
                            dbRow = DirectCast(Grid.Rows(i).Tag, dbPacket)
                            Exit For
                        End If
                    Next
                Else
                    dbRow = DirectCast(Grid.SelectedRows(0).Tag, dbPacket)
                End If
                ' A row's CurrentTel takes priority; search text with any digits is used only when
                ' no row packet was found.
                If dbRow IsNot Nothing Then
                    sTel = CStr(dbRow.Value("CurrentTel", Nothing))
                ElseIf Len(DigitsOnly(tsSearch.Text, False)) > 0 Then
                    sTel = tsSearch.Text
                End If
            End If
        End If

        If Len(sTel) > 0 Then
            ' If the device has a call that is Connected, HeldXfer or Conferenced, the number
            ' becomes a transfer target rather than a new call.
            Dim sConnId As String = m_DeviceT.GetConnectionId("Connected,HeldXfer,Conferenced")
            If Len(sConnId) > 0 Then
                m_DeviceT.SetupTransfer(sConnId, sTel)
            Else
                m_DeviceT.MakeCall(sTel)
            End If
        End If
        ' The search box is cleared even when nothing was dialed.
        tsSearch.Text = ""
        Grid.Focus()
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.btnDial_Click")
        Resume Next
    End Sub

    Public Delegate Sub InitializeDev_Delegate(ByVal Device As UCClient.Interfaces.IDeviceTelephony, ByVal sView As String)

    Private Sub Grid_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Grid.KeyDown
        On Error GoTo ErrHand
        ' Marking Enter as handled stops the DataGridView from moving the selection to the next
        ' row.
        If e.KeyCode = Keys.Enter Then e.Handled = True
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.Grid_KeyDown")
        Resume Next
    End Sub

    ''' <summary>
    ''' Each width change is saved at once unless LoadCustom has set m_NoSave.
    ''' </summary>
    Private Sub Grid_ColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles Grid.ColumnWidthChanged
        On Error GoTo ErrHand
        SaveCustom()
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.Grid_ColumnWidthChanged")
        Resume Next
    End Sub

    ''' <summary>
    ''' Column reorders are saved the same way, so display indexes survive a restart.
    ''' </summary>
    Private Sub Grid_ColumnDisplayIndexChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewColumnEventArgs) Handles Grid.ColumnDisplayIndexChanged
        On Error GoTo ErrHand
        SaveCustom()
        Exit Sub
ErrHand:
        DealError(Err.Description & "  @  PresenceList.Grid_ColumnDisplayIndexChanged")
        Resume Next
    End Sub

End Class
