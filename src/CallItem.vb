''' <summary>
''' Displays one call or connection entity: called and calling party, extension, state and a running
''' duration. Initialize picks the display mode from the entity type, fetches the entity from the
''' shared gSession through the filter and draws it. The held entity's Updated and Removed events
''' trigger a redraw, moved onto the UI thread when needed. Redraw sets the duration once from the
''' start time, and after that each timer tick adds one second.
''' </summary>
Friend Class CallItem
    Inherits System.Windows.Forms.UserControl

    Public WithEvents Connection As UCClient.Entity
    Public EntityName As String = ""
    Public DurationTotal As Integer = 0
    Dim m_Style As Integer = 0

    Public ReadOnly Property Entity() As UCClient.Entity
        Get
            Return Connection
        End Get
    End Property

    Public Sub New()

      ' This call is required by the Windows Form Designer.
      InitializeComponent()

    End Sub

    ''' <summary>
    ''' Returns False for a type other than CONNECTION or CALL, or when the filter or session is
    ''' missing. The entity is always fetched as CONNECTION, whatever the type. Errors go to
    ''' DealError and execution resumes at the next statement.
    ''' </summary>
    Public Function Initialize(ByVal sEntityType As String, ByVal _Filter As UCClient.dbFilter) As Boolean
      On Error GoTo ErrorHandler

      ' Cleared first, so an early False leaves no earlier entity for Redraw or the timer to use.
      Connection = Nothing
      EntityName = UCase(sEntityType)

      Select Case UCase(sEntityType)
        Case "CONNECTION"
          txtExtension.Visible = True
        Case "CALL"
          txtExtension.Visible = False
        Case Else
          Return False
      End Select

      If _Filter Is Nothing Then Return False
      If gSession Is Nothing Then Return False

      Connection = gSession.dbGetEntity("CONNECTION", _Filter, Nothing, True)

      Redraw()

      Return True

      Exit Function
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Initialize")
      Resume Next
    End Function

    Private Sub Connection_Removed(ByVal sEntityId As String) Handles Connection.Removed
      On Error GoTo ErrorHandler

      ' Redraws with the entity's last values, then stops the timer so the shown duration freezes.
      Connection_Updated(sEntityId, Nothing, "")
      Timer1.Enabled = False

      Exit Sub
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Connection_Removed")
      Resume Next
    End Sub

    Private Sub Connection_Updated(ByVal sEntityId As String, ByVal Packet As UCClient.dbPacket, ByVal sChanges As String) Handles Connection.Updated
      On Error GoTo ErrorHandler

      ' Events may arrive on another thread. BeginInvoke posts the same handler to the control's
      ' thread with the same arguments.
      If Me.InvokeRequired Then
        Me.BeginInvoke(New Delegate_ItemUpdated(AddressOf Connection_Updated), New Object() {sEntityId, Packet, sChanges})
        Exit Sub
      End If

      Redraw()

      Exit Sub
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Connection_Updated")
      Resume Next
    End Sub

    Public Sub Redraw()
      On Error GoTo ErrorHandler

      If Connection Is Nothing Then Exit Sub

      If EntityName = "CONNECTION" Then
        txtCalled.Text = Connection.Value("Call\CalledContact\Tel") & " " & Connection.Value("Call\CalledContact\Name")
        txtCaller.Text = Connection.Value("Call\CallerContact\Tel") & " " & Connection.Value("Call\CallerContact\Name")
        txtExtension.Text = Connection.Value("Contact\Tel")
      ElseIf EntityName = "CALL" Then
        txtCalled.Text = Connection.Value("Call\CalledContact\Tel") & " " & Connection.Value("Call\CalledContact\Name")
        txtCaller.Text = Connection.Value("Call\CallerContact\Tel") & " " & Connection.Value("Call\CallerContact\Name")
        txtExtension.Text = ""
      End If

      txtState.Text = Proper(Connection.Value("State"), False)

      ' Computed only while DurationTotal is 0, so later redraws keep the tick count. A missing
      ' Start defaults to Now, which gives 0. For example, a start 90 seconds ago gives 90, shown
      ' as 00:01:30.
      If DurationTotal = 0 Then DurationTotal = CInt(DateDiff(DateInterval.Second, _
                                                              CDate(Connection.Value("Start", Now)), _
                                                              Now))
      ' Shows the duration at once instead of after the next tick.
      txtDuration.Text = New TimeSpan(0, 0, DurationTotal).ToString()

      Exit Sub
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Redraw")
      Resume Next
    End Sub
    Public Sub Redraw(ByVal Packet As UCClient.dbPacket)
      On Error GoTo ErrorHandler

      ' Merges the packet into the held entity before drawing, so Connection must already be set.
      Connection.Merge(Packet, False)
      Redraw()

      Exit Sub
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Redraw")
      Resume Next

    End Sub

    Private Sub CallItem_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
      On Error GoTo ErrorHandler

      If Connection Is Nothing Then Exit Sub

      ' Counts on from the value Redraw derived: 90 becomes 91, shown as 00:01:31.
      DurationTotal += 1

      Dim dt As New TimeSpan(0, 0, DurationTotal)

      txtDuration.Text = dt.ToString()

      Exit Sub
ErrorHandler:
      DealError(Err.Description & "  @  CallItem.Redraw")
      Resume Next

    End Sub

    Private Sub txtDuration_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDuration.Click

    End Sub

End Class
