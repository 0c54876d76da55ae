Namespace T4
''' <summary>
''' Date time display settings used when formatting and displaying times
''' </summary>
''' <remarks></remarks>
Public Class DateTimeDisplaySettings
    ''' <summary>
    ''' Shared by every instance. When Nothing, LocalDate returns the stored time unchanged.
    ''' </summary>
    Private Shared moTimeZoneInfo As TimeZoneInfo

    ''' <summary>
    ''' The platform-wide time zone, which should always be GMT
    ''' </summary>
    ''' <remarks>
    ''' At a certain point in the future, we may switch to using UTC as a central
    ''' date-time point, but until then, this should remain 'GMT'.
    ''' </remarks>
    Public Shared Property TimeZoneInfo As TimeZoneInfo
        Get
            Return moTimeZoneInfo
        End Get
        Set
            moTimeZoneInfo = Value
        End Set
    End Property
End Class

''' <summary>
''' A DateTime class, which has the timezone offset built-in
''' </summary>
''' <remarks></remarks>
Public Class DateTimeDisplay
    Implements IComparable, IComparable(Of DateTimeDisplay)

    Private mdtSystemDate As DateTime
    Private _IsEmpty As Boolean

    ''' <summary>
    ''' Only this constructor marks an instance empty, and its SystemDate is DateTime.MinValue. The
    ''' Create methods always give non-empty instances.
    ''' </summary>
    Public Sub New()
        _IsEmpty = True
    End Sub

    Private Sub New(systemdate As DateTime)
        Me.mdtSystemDate = systemdate
    End Sub

    Private Sub New(systemticks As Long)
        Me.mdtSystemDate = New DateTime(systemticks)
    End Sub

    Public Shared Function Create(systemdate As DateTime) As DateTimeDisplay
        Return New DateTimeDisplay(systemdate)
    End Function

    Public Shared Function Create(year As Integer, month As Integer, day As Integer, hour As Integer, minute As Integer, second As Integer) As DateTimeDisplay
        Return New DateTimeDisplay(New DateTime(year, month, day, hour, minute, second))
    End Function

    Public Shared Function Create(systemticks As Long) As DateTimeDisplay
        Return New DateTimeDisplay(systemticks)
    End Function

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return _IsEmpty
        End Get
    End Property

    Public ReadOnly Property LocalDate As DateTime
        Get
            ' Converted on each read, so changing the shared time zone changes LocalDate for
            ' existing instances.
            Return Me.ConvertTime(mdtSystemDate, DateTimeDisplaySettings.TimeZoneInfo)
        End Get
    End Property

    Public ReadOnly Property SystemDate As DateTime
        Get
            Return mdtSystemDate
        End Get
    End Property

    ''' <summary>
    ''' Orders by SystemDate only. Nothing sorts before any instance, and empty instances sort as
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function CompareTo(other As DateTimeDisplay) As Integer Implements IComparable(Of DateTimeDisplay).CompareTo
        If other Is Nothing Then
            Return 1
        End If

        Return Me.SystemDate.CompareTo(other.SystemDate)
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim other As DateTimeDisplay = TryCast(obj, DateTimeDisplay)

        If other Is Nothing Then
            Return 1
        End If

        Return Me.CompareTo(other)
    End Function

    Private Function ConvertTime(dt As DateTime, info As TimeZoneInfo) As DateTime
        If info Is Nothing Then
            Return dt
        End If

        ' The stored value is platform time, so it converts from the platform zone into the
        ' machine's local zone, whatever its Kind.
        Return TimeZoneInfo.ConvertTime(DateTime.SpecifyKind(dt, DateTimeKind.Unspecified), info, TimeZoneInfo.Local)
    End Function

End Class
End Namespace
