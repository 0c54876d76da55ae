' Groups small helpers: a clock that uses GetSystemTimePreciseAsFileTime when the OS exports it, a
' cached host name, a culture name/display pair, a CPU usage snapshot, and an inclusive day-level
' date range. HighResolutionDateTime checks availability once in its shared constructor and
' derives Now, Today, FirstOfMonth and StartOfWeek from UtcNow. PerformanceSnapshot primes its
' counters when created and keeps each thread's processor times between calls so it can print
' deltas. DateRange strips the time of day on construction and keeps an empty flag separate from
' its dates.
Imports System.Net
Imports System.Text
Imports System.Management

Namespace T4

    '********************************************************************************
    Public NotInheritable Class HighResolutionDateTime

        ''' <summary>
        ''' The private constructor prevents instances; only the shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The import has no body; the entry point is resolved on the first call, so a missing
        ''' export surfaces there as EntryPointNotFoundException.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("Kernel32.dll")>
        Private Shared Sub GetSystemTimePreciseAsFileTime(ByRef filetime As Long)
        End Sub

        Private Shared m_IsAvailable As Boolean

        Shared Sub New()
            Try
                ' Probe call whose result is discarded; it only tests whether the export exists.
                GetSystemTimePreciseAsFileTime(0)
                IsAvailable = True
            Catch ex As EntryPointNotFoundException
                ' When the export is missing, the fallback to DateTime.UtcNow holds for the
                ' lifetime of the process.
                IsAvailable = False
                Trace.WriteLine("HighResolutionDateTime Not Available", "Warning")
            End Try
        End Sub

        Public Shared Property IsAvailable As Boolean
            Get
                Return m_IsAvailable
            End Get
            Private Set(value As Boolean)
                m_IsAvailable = value
            End Set
        End Property

        Public Shared ReadOnly Property UtcNow As DateTime
            Get
                If Not IsAvailable Then
                    Return DateTime.UtcNow
                End If

                Dim filetime As Long
                GetSystemTimePreciseAsFileTime(filetime)

                ' FromFileTimeUtc turns the FILETIME count into a DateTime with Kind Utc.
                Return DateTime.FromFileTimeUtc(filetime)
            End Get
        End Property

        Public Shared ReadOnly Property Now As DateTime
            Get
                ' Conversion uses the machine's current time zone rules, so Today and the values
                ' derived from it are local dates.
                Return UtcNow.ToLocalTime()
            End Get
        End Property

        Public Shared ReadOnly Property UtcToday As DateTime
            Get
                Return UtcNow.Date
            End Get
        End Property

        Public Shared ReadOnly Property Today As DateTime
            Get
                Return Now.Date
            End Get
        End Property

        Public Shared ReadOnly Property FirstOfMonth As DateTime
            Get
                With Today
                    ' Midnight on day 1 of the current local month.
                    Return New DateTime(.Year, .Month, 1)
                End With
            End Get
        End Property

        Public Shared ReadOnly Property StartOfWeek As DateTime
            Get
                With Today
                    ' DayOfWeek counts Sunday as 0, so weeks start on Sunday; a Wednesday (3)
                    ' moves back three days.
                    Return .AddDays(-1 * .DayOfWeek)
                End With
            End Get
        End Property

    End Class

    '********************************************************************************
    Public Class NetworkUtil
        Public Shared ReadOnly MachineName As String

        Shared Sub New()
            ' Resolved once, the first time the class is used; a failure in Dns.GetHostEntry
            ' surfaces as a TypeInitializationException.
            MachineName = Dns.GetHostEntry("localhost").HostName
        End Sub

    End Class

    '********************************************************************************
    Public Class CultureItem
        Public ReadOnly Name As String
        Public ReadOnly DisplayName As String

        ''' <summary>
        ''' Friend, so only code in this assembly creates items.
        ''' </summary>
        Friend Sub New(psName As String, pstrDisplayName As String)
            Name = psName
            DisplayName = pstrDisplayName
        End Sub

        ''' <summary>
        ''' Returns the display name, so controls that show items through ToString display it.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

    End Class

    '********************************************************************************
    Public Class PerformanceSnapshot
        Implements IDisposable

        ''' <summary>
        ''' A GUID unique to each instance, exposed through ObjectID.
        ''' </summary>
        Private msObjectID As String = Guid.NewGuid().ToString()
        Private msIdentifier As String = Nothing
        Private moTotCPUPerformanceCounter As New PerformanceCounter("Processor", "% Processor Time", "_Total")
        Private moProcessCPUPerformanceCounter As New PerformanceCounter("Process", "% Processor Time", System.Diagnostics.Process.GetCurrentProcess().ProcessName)

        'Per-thread processor time (total, user), keyed by Win32 thread ID
        Private mdThreadCPUUsage As New Dictionary(Of Int32, Tuple(Of Long, Long))

        ''' <summary>
        ''' ProcessThread.Id holds OS thread ids, so matching the calling thread needs the native id
        ''' rather than a managed thread id.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("Kernel32", EntryPoint:="GetCurrentThreadId", CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
             ExactSpelling:=True, SetLastError:=True)> Private Shared Function GetCurrentWin32ThreadId() As Int32
        End Function
        Public Sub New()
            ' The first NextValue on a rate counter returns 0; reading both here means the next
            ' read measures the interval since construction.
            GetCPUTotal()
            GetCPUProcess()
        End Sub

        Public Sub New(psIdentifier As String)
            If Not String.IsNullOrWhiteSpace(psIdentifier) Then
                msIdentifier = psIdentifier
            End If
            GetCPUTotal()
            GetCPUProcess()
        End Sub

        Public ReadOnly Property ObjectID() As String
            Get
                Return msObjectID
            End Get
        End Property

        ' % Processor Time 
        '   This value displays the average percentage of busy 
        '   time for all processor threads. It is calculated by 
        '   monitoring the time that the service is inactive and 
        '   subtracting that value from 100%. 
        Public Function GetCPUTotal() As Double
            Return moTotCPUPerformanceCounter.NextValue
        End Function

        Public Function GetCPUProcess() As Double
            ' The per-process counter can reach 100 times the core count; dividing scales it to
            ' the whole machine, so 200 on 8 cores gives 25.
            Return ((moProcessCPUPerformanceCounter.NextValue) / Environment.ProcessorCount)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            moTotCPUPerformanceCounter.Dispose()
            moProcessCPUPerformanceCounter.Dispose()
        End Sub

        ''' <summary>
        ''' Each call advances both counters, so the figures cover the time since the previous read
        ''' on this instance; any exception is traced and Nothing is returned.
        ''' </summary>
        Public Function GetCurrentPerformance() As String
            Dim sbStatistics As New System.Text.StringBuilder

            Try
                sbStatistics.Append("Time [")
                sbStatistics.Append(HighResolutionDateTime.Now.ToString("HH:mm:ss.fff"))
                sbStatistics.Append("] ")

                If Not String.IsNullOrWhiteSpace(msIdentifier) Then
                    sbStatistics.Append("ID [")
                    sbStatistics.Append(msIdentifier)
                    sbStatistics.Append("] ")
                End If

                sbStatistics.Append("CPUP [")
                sbStatistics.Append(GetCPUProcess().ToString("F"))
                sbStatistics.Append("] ")

                sbStatistics.Append("CPUT [")
                sbStatistics.Append(GetCPUTotal().ToString("F"))
                sbStatistics.Append("] ")

                'Get CPU for this thread...
                For Each oThread As ProcessThread In System.Diagnostics.Process.GetCurrentProcess().Threads
                    ' Finds the OS thread that is making this call among the process's threads.
                    If oThread.Id = GetCurrentWin32ThreadId() Then
                        sbStatistics.Append("ThUID [")
                        sbStatistics.Append(oThread.Id.ToString())
                        sbStatistics.Append("] ")

                        sbStatistics.Append("ThPT [")
                        sbStatistics.Append(oThread.TotalProcessorTime.Ticks.ToString())
                        sbStatistics.Append(" t ")
                        sbStatistics.Append(oThread.TotalProcessorTime.ToString())
                        sbStatistics.Append(" u ")
                        sbStatistics.Append(oThread.UserProcessorTime.ToString())
                        sbStatistics.Append("]")

                        ' The lock protects the dictionary when one instance is used from several
                        ' threads.
                        SyncLock mdThreadCPUUsage
                        If mdThreadCPUUsage.ContainsKey(oThread.Id) Then
                            sbStatistics.Append(" ThPTD [t")
                            ' Deltas are in 100 ns ticks padded to seven digits; for example
                            ' 1,234,567 ticks is about 0.12 seconds since this thread's previous
                            ' call.
                            sbStatistics.Append((oThread.TotalProcessorTime.Ticks - mdThreadCPUUsage(oThread.Id).Item1).ToString("D7"))
                            sbStatistics.Append(" u ")
                            sbStatistics.Append((oThread.UserProcessorTime.Ticks - mdThreadCPUUsage(oThread.Id).Item2).ToString("D7"))
                            sbStatistics.Append("]")
                        End If

                        ' Stores the current totals as this thread's baseline for its next call.
                        mdThreadCPUUsage(oThread.Id) = New Tuple(Of Long, Long)(oThread.TotalProcessorTime.Ticks, oThread.UserProcessorTime.Ticks)
                        End SyncLock
                        Exit For
                    End If
                Next

            Catch oEx As Exception
                Trace.WriteLine("Definitions.PerformanceSnapshot().GetCurrentPerformance, Exception in procuring statistics: [" & oEx.ToString & "]", "Warning")
                Return Nothing
            End Try

            Return sbStatistics.ToString
        End Function

    End Class

    '********************************************************************************
    Public Class DateRange

        ''' <summary>
        ''' Placeholder dates for an empty range; equality between empty ranges relies on the empty
        ''' flag, not on these dates.
        ''' </summary>
        Private mdtStartDate As Date = #1/1/2000#
        Private mdtEndDate As Date = #1/1/2000#
        Private mbIsEmpty As Boolean = True

        ''' <summary>
        ''' Shared empty instance returned by Intersection.
        ''' </summary>
        Public Shared ReadOnly Empty As New DateRange

        ' Creates an empty Date Range
        Public Sub New()
            mbIsEmpty = True
        End Sub

        ' Creates a new Date Range from two dates
        Public Sub New(pdtDateStart As Date, pdtDateEnd As Date)
            mdtStartDate = GetDate(pdtDateStart)
            mdtEndDate = GetDate(pdtDateEnd)
            ' The dates may be given in either order; IsNormal reports whether the end is on or
            ' after the start.
            mbIsEmpty = False
        End Sub

        Public Shared Function GetDate(pdtDate As DateTime) As DateTime
            ' Keeps only the calendar date at midnight, and the result has Kind Unspecified.
            Return New DateTime(pdtDate.Year, pdtDate.Month, pdtDate.Day, 0, 0, 0, 0)
        End Function

        ' Empty Status
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return mbIsEmpty
            End Get
        End Property

        ' Number of days
        Public ReadOnly Property Count() As Integer
            Get
                If mbIsEmpty Then
                    Return 0
                Else
                    ' The count is inclusive: 3rd to 5th gives 2 + 1 = 3. A reversed range such as
                    ' 5th to 3rd gives -1.
                    Return CInt((mdtEndDate - mdtStartDate).Days) + 1
                End If
            End Get
        End Property

        ' Start Date
        Public ReadOnly Property StartDate() As Date
            Get
                Return mdtStartDate
            End Get
        End Property

        ' End Date
        Public ReadOnly Property EndDate() As Date
            Get
                Return mdtEndDate
            End Get
        End Property

        ' Normalcy
        Public ReadOnly Property IsNormal() As Boolean
            Get
                ' An empty range has equal placeholder dates, so it reports normal.
                Return mdtEndDate >= mdtStartDate
            End Get
        End Property

        ' Contains a Date
        Public Function Contains(pdtDate As Date) As Boolean
            pdtDate = GetDate(pdtDate)
            ' A reversed range contains no date, because the start is after the end.
            Return ((pdtDate >= mdtStartDate) AndAlso (pdtDate <= mdtEndDate))
        End Function

        ' Intersects with another range
        Public Function Intersects(poRng As DateRange) As Boolean
            ' The third clause covers this range lying wholly inside the other: for 3–5 against
            ' 1–10, neither of the other range's ends falls inside 3–5.
            Return Me.Contains(poRng.StartDate) OrElse Me.Contains(poRng.EndDate) OrElse
                (Me.StartDate >= poRng.StartDate AndAlso Me.EndDate <= poRng.EndDate)
        End Function

        ' Expand the range to include a date
        Public Function Expanded(pdtDate As Date) As DateRange
            Return Expanded(New DateRange(pdtDate, pdtDate))
        End Function

        ' Expand the range to include another range
        Public Function Expanded(poRng As DateRange) As DateRange
            ' The empty cases return an existing instance rather than a copy.
            If IsEmpty AndAlso Not poRng.IsEmpty Then
                Return poRng
            ElseIf Not IsEmpty AndAlso poRng.IsEmpty Then
                Return Me
            ElseIf IsEmpty AndAlso poRng.IsEmpty Then
                Return Me
            Else
                ' Both ranges are normalized before taking the earliest start and the latest end;
                ' for example 5–1 and 8–10 give 1–10.
                Dim oNormalA As DateRange = Me.Normalized()
                Dim oNormalB As DateRange = poRng.Normalized()
                Dim dtStart As DateTime = If(oNormalB.StartDate.CompareTo(oNormalA.StartDate) < 0,
                                                 oNormalB.StartDate, oNormalA.StartDate)
                Dim dtEnd As DateTime = If(oNormalB.EndDate.CompareTo(oNormalA.EndDate) > 0,
                                               oNormalB.EndDate, oNormalA.EndDate)
                Return New DateRange(dtStart, dtEnd)
            End If
        End Function

        ' Get a normalized version of the range
        Public Function Normalized() As DateRange
            If Not IsNormal Then
                Return Reversed()
            Else
                Return Me
            End If
        End Function

        ' Get a reversed version of the range
        Public Function Reversed() As DateRange
            Return New DateRange(mdtEndDate, mdtStartDate)
        End Function

        ' Overrides
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim rng As DateRange = TryCast(obj, DateRange)
            If rng Is Nothing Then
                Return False
            ElseIf rng.mbIsEmpty AndAlso mbIsEmpty Then
                Return True
            Else
                Return (rng.mdtStartDate = mdtStartDate) AndAlso
                    (rng.mdtEndDate = mdtEndDate)
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Every empty range shares the placeholder dates, so they hash alike, which agrees
            ' with Equals.
            Return mdtStartDate.GetHashCode Xor mdtEndDate.GetHashCode
        End Function
        Public Overrides Function ToString() As String
            If IsEmpty Then
                Return "<Empty>"
            Else
                ' In a custom format "/" becomes the current culture's date separator.
                Return String.Format("{0:MM/dd/yyyy} to {1:MM/dd/yyyy}", mdtStartDate, mdtEndDate)
            End If
        End Function

        ' Intersect two normalized Date Ranges
        Public Shared Function Intersection(poRng1 As DateRange, poRng2 As DateRange) As DateRange
            ' The Intersects check keeps disjoint inputs from producing a reversed result.
            If poRng1.IsEmpty OrElse poRng2.IsEmpty OrElse Not poRng1.Intersects(poRng2) Then
                Return Empty
            Else
                'NOTE: After this block, the intersection is rightside-up!
                Dim dtStart As Date = If((poRng1.StartDate > poRng2.StartDate),
                                             poRng1.StartDate, poRng2.StartDate)
                Dim dtEnd As Date = If((poRng1.EndDate < poRng2.EndDate),
                                             poRng1.EndDate, poRng2.EndDate)

                ' The later start and the earlier end; for example 1–10 with 5–20 gives 5–10.
                Return New DateRange(dtStart, dtEnd)
            End If
        End Function

        ''' <summary>
        ''' Subtracts r2 from r1 and returns zero, one or two pieces: 1–10 minus 4–6 gives 1–3 and
        ''' 7–10, and 1–10 minus 1–10 gives none.
        ''' </summary>
        Public Shared Function Remove(r1 As DateRange, r2 As DateRange) As DateRange()
            If r1.IsEmpty Then
                Return New DateRange() {}
            End If
            If r2.IsEmpty OrElse Not r1.Intersects(r2) Then
                Return New DateRange() {r1}
            End If

            Dim rngs As New List(Of DateRange)
            ' The piece before r2 starts, kept only if it is not reversed.
            Dim r As New DateRange(r1.StartDate, r2.StartDate.AddDays(-1))
            If r.IsNormal Then
                rngs.Add(r)
            End If

            ' The piece after r2 ends, kept only if it is not reversed.
            r = New DateRange(r2.EndDate.AddDays(1), r1.EndDate)
            If r.IsNormal Then
                rngs.Add(r)
            End If

            Return rngs.ToArray
        End Function

        Public Shared Operator =(poRng1 As DateRange, poRng2 As DateRange) As Boolean
            ' Also true when both sides are Nothing.
            If Object.ReferenceEquals(poRng1, poRng2) Then
                Return True

            ElseIf (poRng1 Is Nothing) OrElse (poRng2 Is Nothing) Then
                Return False

            ElseIf (poRng1.mbIsEmpty) AndAlso (poRng2.mbIsEmpty) Then
                Return True

            Else
                Return (poRng1.mdtStartDate = poRng2.mdtStartDate) AndAlso
                    (poRng1.mdtEndDate = poRng2.mdtEndDate)
            End If
        End Operator

        Public Shared Operator <>(poRng1 As DateRange, poRng2 As DateRange) As Boolean
            ' Defined through = so that both operators stay consistent.
            Return Not (poRng1 = poRng2)
        End Operator

    End Class

End Namespace
