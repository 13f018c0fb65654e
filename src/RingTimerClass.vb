Imports System.Threading
'if you create a timer thread to look for ring buffer data the 250ms render 3-4x faster
Public Class RingTimerClass
  Public Sub New()
    ' Ticks run on thread-pool threads, so Tick handlers run off the UI thread.
    RingTimer = New Timer(AddressOf RingTimer_Tick, 0, 250, 250)
    Quarter = 0
  End Sub

  Public Event Tick(Quarter As Integer)
  Private RingTimer As Timer
  Dim Working As Integer
  Friend Quarter As Integer

  Private Sub RingTimer_Tick(state As Object)
    On Error GoTo eTrap
    ' A tick arriving while handlers still run is skipped; the check and the set are one step.
    If Interlocked.CompareExchange(Working, 1, 0) = 1 Then Exit Sub

    Quarter += 1
    ' Quarter cycles 1, 2, 3, 0, once per second.
    If Quarter >= 4 Then Quarter = 0

    RaiseEvent Tick(Quarter)
    Working = 0
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  FenviLor.RingTimer_Tick")
    Resume Next
  End Sub

  'used when 3rd party wants to attach to this TimerTick
  Public Sub AttachEvent(_Delegate As TickEventHandler)
    On Error GoTo eTrap
    AddHandler Me.Tick, _Delegate
    Exit Sub
eTrap:
    DealError(Err.Description & "  @  FenviLor.AttachEvent")
    Resume Next
  End Sub
End Class
