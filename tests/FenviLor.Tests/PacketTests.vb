''' <summary>Packets as the project's own controls read them: "Name=Value" lists, ids and defaults.</summary>
Public Class PacketTests

  <Fact>
  Public Sub ComboInputSelectsTheItemWhoseIdMatches()
    Dim ctl As New ctlInput
    ctl.Initialize("Direction", "COMBO:I,O,N", "O")
    Assert.Equal("O", ctl.Value)
    ctl.Initialize("Direction", "COMBO:I,O,N", "X")
    Assert.Equal("", ctl.Value)
  End Sub

End Class
