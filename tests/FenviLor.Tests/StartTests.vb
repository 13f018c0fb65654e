''' <summary>The start: sign-in, the main device and the tray, as Sub Main joins them.</summary>
Public Class StartTests

  <Fact>
  Public Sub StartSignsInAndShowsTheLineOnTheTray()
    Fixture.SignIn()
    Assert.True(gSession.Connected)
    Assert.Equal("anna", CStr(gSession.User.Value("ShortName")))
    Assert.Equal("ONHOOK", gDevice.State)
    Assert.NotNull(gTrayMenu)
    Assert.True(gSession.HasPolicy("OtherHistory"))
    Assert.False(gSession.HasPolicy("NoSuchPolicy"))
  End Sub

End Class
