Public Class ScratchH7
  <Fact>
  Public Sub CallHistoryPagingRace()
    Fixture.SignIn()
    For i As Integer = 1 To 60
      Dim x As New dbPacket("Values")
      x.Value("CallHistoryId") = "S" & i : x.Value("DeviceId") = "998" : x.Value("Start") = "2024-05-01 10:" & Format(i Mod 60, "00") & ":00"
      x.Value("Direction") = "I" : x.Value("CallHistory\Start") = x.Value("Start")
      gSession.dbSet("CONNECTIONHISTORY", New dbFilter("Id=S" & i), x, New dbOptions("CanCreate"))
    Next
    Dim h As New CallHistory
    Dim f As New Form : h.Dock = DockStyle.Fill : f.Controls.Add(h) : f.Show()
    h.Initialize("CONNECTION", New dbFilter("DeviceId=998"))
    Fixture.Pump(1000)
    Dim nav As ToolStripButton = CType(h.Controls.Find("Navigation", True)(0), ToolStrip).Items("NavRight")
    Dim navL As ToolStripButton = CType(h.Controls.Find("Navigation", True)(0), ToolStrip).Items("NavLeft")
    Dim bad As Integer = 0
    For k As Integer = 1 To 20
      nav.PerformClick() : Fixture.Pump(600)
      Dim n As Integer = 0
      For Each r As DataGridViewRow In h.Grid.Rows
        If TypeOf r.Tag Is dbPacket AndAlso Len(CType(r.Tag, dbPacket).Value("CallId")) > 0 Then n += 1
      Next
      If n <> 10 Then bad += 1
      navL.PerformClick() : Fixture.Pump(600)
    Next
    Assert.Equal(0, bad)
  End Sub
End Class
