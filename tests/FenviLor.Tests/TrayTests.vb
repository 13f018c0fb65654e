Public Class TrayTests
  <Fact> Public Sub P1()
    Fixture.SignIn()
    Console.Error.WriteLine("P1 thread " & Threading.Thread.CurrentThread.ManagedThreadId & " " & gTrayMenu.InvokeRequired & " " & Threading.Thread.CurrentThread.GetApartmentState().ToString)
  End Sub
  <Fact> Public Sub P2()
    Fixture.SignIn()
    Console.Error.WriteLine("P2 thread " & Threading.Thread.CurrentThread.ManagedThreadId & " " & gTrayMenu.InvokeRequired)
  End Sub
End Class
Public Class TrayTests2
  <Fact> Public Sub P3()
    Fixture.SignIn()
    Console.Error.WriteLine("P3 thread " & Threading.Thread.CurrentThread.ManagedThreadId & " " & gTrayMenu.InvokeRequired)
  End Sub
End Class
