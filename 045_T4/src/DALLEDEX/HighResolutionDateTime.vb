Namespace T4

''' <summary>Obtains the current system time with the highest possible resolution.</summary>
Public NotInheritable Class HighResolutionDateTime
  ''' <summary>
  ''' Only shared members are provided, so no instances are created.
  ''' </summary>
  Private Sub New()
  End Sub
  ''' <summary>Gets a value that indicates whether the high resolution date is available.</summary>
  Public Shared ReadOnly Property IsAvailable() As Boolean
    Get
      ' Always True, because every member reads DateTime directly.
      Return True
    End Get
  End Property

  ''' <summary>Gets the current high resolution date time (UTC).</summary>
  Public Shared ReadOnly Property UtcNow() As DateTime
    Get
      Return DateTime.UtcNow
    End Get
  End Property

  ''' <summary>Gets the current high resolution date time (Local time).</summary>
  Public Shared ReadOnly Property Now() As DateTime
    Get
      Return DateTime.Now
    End Get
  End Property

  ''' <summary>Gets the current high resolution date (UTC) (time at midnight).</summary>
  Public Shared ReadOnly Property UtcToday() As DateTime
    Get
      ' This is the UTC date, which can differ from Today around local midnight.
      Return DateTime.UtcNow.Date
    End Get
  End Property

  ''' <summary>Gets the current high resolution date (Local time) (time at midnight).</summary>
  Public Shared ReadOnly Property Today() As DateTime
    Get
      Return DateTime.Today
    End Get
  End Property

  ''' <summary>Gets the current high resolution date (Local time) at start of month.</summary>
  Public Shared ReadOnly Property FirstOfMonth() As DateTime
    Get
      Dim ltToday As DateTime = DateTime.Today
      ' The result is midnight on the 1st, with Kind Unspecified.
      Return New DateTime(ltToday.Year, ltToday.Month, 1)
    End Get
  End Property

  ''' <summary>Gets the current high resolution date (Local time) at start of week.</summary>
  Public Shared ReadOnly Property StartOfWeek() As DateTime
    Get
      Dim ltToday As DateTime = DateTime.Today
      ' DayOfWeek counts from Sunday as 0, so the week starts on Sunday. A Wednesday steps back 3
      ' days.
      Return ltToday.AddDays(0 - ltToday.DayOfWeek)
    End Get
  End Property

End Class

End Namespace
