' Wraps a Stopwatch and reports elapsed time as Stopwatch ticks, microseconds, milliseconds,
' seconds or a TimeSpan. Start resets the watch and runs it. Each Stop function halts the watch
' before reading it, so its value stays fixed until the next Start.
Namespace T4
Public Class PerformanceTimer

  Public Shared ReadOnly TicksPerSecond As Long

  Private _stopWatch As New Stopwatch

  ReadOnly Property StartTime As Long
    Get
      Return 0
    End Get
  End Property

  Public Sub New()
  End Sub

  Public Sub New(pbAutoStart As Boolean)
    If pbAutoStart Then _stopWatch.Start()
  End Sub

  ReadOnly Property ElapsedTicks As Long
    Get
      Return _stopWatch.ElapsedTicks
    End Get
  End Property

  ReadOnly Property ElapsedMicroseconds As Decimal
    Get
      ' These are Stopwatch ticks, scaled by Stopwatch.Frequency. At 10,000,000 per second, 25
      ' ticks give 2.5 microseconds.
      Return CDec(_stopWatch.ElapsedTicks) * 1000000D / Stopwatch.Frequency
    End Get
  End Property

  ReadOnly Property ElapsedMilliseconds As Decimal
    Get
      Return _stopWatch.ElapsedMilliseconds
    End Get
  End Property

  ReadOnly Property ElapsedSeconds As Decimal
    Get
      ' Whole milliseconds divided by 1000, so 1234 ms gives 1.234 and the resolution is one
      ' millisecond.
      Return _stopWatch.ElapsedMilliseconds / 1000
    End Get
  End Property

  ReadOnly Property ElapsedTimeSpan As TimeSpan
    Get
      Return _stopWatch.Elapsed
    End Get
  End Property

  Public Sub Start()
    _stopWatch.Restart()
  End Sub

  Public Sub [Stop]()
    _stopWatch.Stop()
  End Sub

  Public Function StopSeconds() As Decimal
    [Stop]()
    Return ElapsedSeconds
  End Function

  Public Function StopMilliseconds() As Decimal
    [Stop]()
    Return ElapsedMilliseconds
  End Function

  Public Function StopTicks() As Long
    [Stop]()
    Return ElapsedTicks
  End Function

End Class
End Namespace
