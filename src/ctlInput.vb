''' <summary>
''' A labelled single-field editor that shows a text box, a multiline text box or a combo box,
''' chosen by the type string passed to Initialize. Initialize parses that string, fills the field
''' and sets m_Type, which then fixes the control's height in the Resize handler and decides where
''' Value reads from. The focus and mouse handlers keep two flags that ShowBorder turns into the
''' background colour. Any text edit or combo selection change is re-raised as Changed.
''' </summary>
Public Class ctlInput
    Private m_HasFocus, m_HasMouse As Boolean
    Private m_Name As String = ""
    ''' <summary>
    ''' Initialize sets this to the upper-cased part of the type string before any colon, and it
    ''' then drives both the height and Value.
    ''' </summary>
    Private m_Type As String = "TEXTBOX"

#Region "Event Write"

    ''' <summary>
    ''' The height is pinned whatever size is requested: 100 for MULTILINE and 24 for every other
    ''' type, so width is the only dimension a container can change.
    ''' </summary>
    Private Sub ctlInput_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.Resize")
        Resume Next
skiperrorhandsler:

        Me.Height = IIf(m_Type = "MULTILINE", 100, 24)

    End Sub

    Private Sub txtName_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.GotFocus
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.txtName_GotFocus")
        Resume Next
skiperrorhandsler:

        m_HasFocus = True
        ShowBorder()
    End Sub

    Private Sub txtName_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.LostFocus, Me.LostFocus
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.txtName_LostFocus")
        Resume Next
skiperrorhandsler:

        m_HasFocus = False
        ShowBorder()
    End Sub

    Private Sub txtName_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.MouseEnter
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.txtName_MouseEnter")
        Resume Next
skiperrorhandsler:

        m_HasMouse = True
        ShowBorder()
    End Sub

    Private Sub txtName_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.MouseLeave, Me.MouseLeave
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.txtName_MouseLeave")
        Resume Next
skiperrorhandsler:

        m_HasMouse = False
        ShowBorder()
    End Sub
    ''' <summary>
    ''' The background is Gainsboro while the field has focus or the mouse is over it, and White
    ''' only when neither flag is set.
    ''' </summary>
    Private Sub ShowBorder()
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.ShowBorder")
        Resume Next
skiperrorhandsler:

        If m_HasFocus Then
            Me.BackLabel1.BackColor = Color.Gainsboro
            Exit Sub
        End If
        If m_HasMouse Then
            Me.BackLabel1.BackColor = Color.Gainsboro
            Exit Sub
        End If

        BackLabel1.BackColor = Color.White
    End Sub
#End Region

    ''' <summary>
    ''' sType may carry a code list after a colon, so "combo:A,B" gives type COMBO and codes "A,B".
    ''' Appending a colon before InStr means a type with no colon yields empty codes and the whole
    ''' string as the type. Types other than TEXTBOX, COMBO and MULTILINE leave the field as it was.
    ''' </summary>
    Public Sub Initialize(ByVal sLabel As String, ByVal sType As String, ByVal sValue As String)
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.Initialize")
        Resume Next
skiperrorhandsler:
        Dim sCodes As String = Mid(sType, InStr(sType & ":", ":") + 1)
        sType = UCase(Strings.Left(sType, InStr(sType & ":", ":") - 1))

        ' The label with spaces and ampersands removed, then upper-cased, so "First &Name" becomes
        ' "FIRSTNAME".
        m_Name = UCase(Replace(Replace(sLabel, " ", ""), "&", ""))
        Me.LabelText = QT(sLabel, True, "", "") & ":"

        m_Type = sType

        Select Case sType

            Case "TEXTBOX"
                txtValue.Text = sValue

            Case "COMBO"

                txtValue.Visible = False
                cmbValue.Visible = True
                cmbValue.Items.Clear()
                Dim xRet As UCClient.dbPacket
                ' Each comma-separated code becomes an item whose Id is the raw code and whose
                ' displayed Text is its QT form. An empty code list still yields one item with an
                ' empty Id. sValue is then handed to Common.SetComboId to set the selection.
                For Each sItem As String In sCodes.Split(","c)
                    xRet = New UCClient.dbPacket("Item", "Id=" & sItem)
                    xRet.ToStringName = "Text"
                    xRet.Value("Text", Nothing) = QT(sItem, False, "", "")
                    cmbValue.Items.Add(xRet)
                Next sItem
                Common.SetComboId(cmbValue, sValue)

            Case "MULTILINE"

                txtValue.Text = sValue
                txtValue.Multiline = True
                txtValue.AcceptsReturn = True
                BackLabel1.Height = 100
                BackLabel2.Height = 98
                txtValue.Height = 96
                ' Re-runs the height rule now that m_Type is MULTILINE, so the control grows to
                ' 100 pixels even when no resize is pending.
                ctlInput_Resize(Nothing, Nothing)

        End Select

    End Sub

    ''' <summary>
    ''' Assigning Text in Initialize raises TextChanged, so Changed can fire while the field is
    ''' still being set up.
    ''' </summary>
    Private Sub txtValue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtValue.TextChanged, cmbValue.SelectedIndexChanged
        On Error GoTo errorhandler

        GoTo skiperrorhandsler
errorhandler:
        DealError(Err.Description & "  @  ctlInput.Initialize")
        Resume Next
skiperrorhandsler:

        RaiseEvent Changed(Me, e)
    End Sub

    Public Property LabelText() As String
        Get
            Return Label1.Text
        End Get
        Set(ByVal value As String)
            Label1.Text = value
        End Set
    End Property

    Public ReadOnly Property Value() As String
        Get
            On Error GoTo errorhandler

            GoTo skiperrorhandsler
errorhandler:
            DealError(Err.Description & "  @  ctlInput.Initialize")
            Resume Next
skiperrorhandsler:

            ' For COMBO, returns the selected item's id through late binding, or an empty string
            ' when nothing is selected; every other type returns the text box contents.
            Select Case m_Type

                Case "COMBO"
                    If cmbValue.SelectedIndex = -1 Then Return ""
                    Return cmbValue.SelectedItem.id

                Case Else
                    Return txtValue.Text

            End Select

        End Get
    End Property

    Public Event Changed(ByVal sender As Object, ByVal e As System.EventArgs)
End Class
