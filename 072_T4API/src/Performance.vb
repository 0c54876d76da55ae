' Measures this process's own load and relays server-side trace data from the host. Performance
' builds nine in-memory counters and starts a background thread. Callers update those counters
' through its raise methods. About once a second the thread computes CPU and memory use, samples
' every counter, and once a minute traces a high/low/average summary and resets it.
' PerformanceMonitor sends a trace subscription through its Host and turns incoming trace messages
' into read-only wrapper objects raised as events; ProcessTrace is the single entry point that
' picks the event by message type.
#Region " Imports "

Imports T4
Imports T4.Messages
Imports System.Threading
Imports System.Diagnostics

#End Region

''' <summary>
''' Holds the client-side counters and the CPU sampling thread; Dispose must be called to end that
''' thread, since it loops until the stop flag is set.
''' </summary>
Friend Class Performance
  Implements IDisposable

  ''' <summary>
  ''' Each counter is paired with a constant that becomes its Name and so appears in the per-minute
  ''' summary trace.
  ''' </summary>
  Private moPingTime As Counter
  Private Const mcsPingTime As String = "PingTime"
  Private moMarketCount As Counter
  Private Const mcsMarketCount As String = "MarketsSubscribed"
  Private moMarketUpdates As Counter
  Private Const mcsMarketUpdates As String = "MarketUpdates"

  Private moAccountCount As Counter
  Private Const mcsAccountCount As String = "AccountsSubscribed"
  Private moAccountUpdates As Counter
  Private Const mcsAccountUpdates As String = "AccountUpdates"
  Private moOrderUpdates As Counter
  Private Const mcsOrderUpdates As String = "OrderUpdates"

  Private moOrderSubmissionSpeed As Counter
  Private Const mcsOrderSubmissionSpeed As String = "OrderSubmissionSpeed"
  Private moOrderRevisionSpeed As Counter
  Private Const mcsOrderRevisionSpeed As String = "OrderRevisionSpeed"
  Private moOrderPullSpeed As Counter
  Private Const mcsOrderPullSpeed As String = "OrderPullSpeed"

  ''' <summary>
  ''' Handle to the current process, refreshed on every timed pass so TotalProcessorTime and
  ''' WorkingSet64 are current.
  ''' </summary>
  Private moProcess As Process
  Private moCPUThread As Thread
  ''' <summary>
  ''' Set by StopCPU and polled by the sampling loop at each 100 ms wake-up.
  ''' </summary>
  Private mbStopping As Boolean = False
  ''' <summary>
  ''' Start of the current CPU measuring interval; the elapsed wall time since it is the divisor of
  ''' the CPU percentage.
  ''' </summary>
  Private mdLastTimer As Date
  ''' <summary>
  ''' Processor time at the previous reading; zero ticks marks that no reading has been taken yet.
  ''' </summary>
  Private mtLastCPUTicks As TimeSpan = New TimeSpan(0)
  ''' <summary>
  ''' Milliseconds between timed passes of the sampling loop.
  ''' </summary>
  Private miTimer As Integer = 1000
  ''' <summary>
  ''' Divides the summed CPU percentage so one fully busy core on a 4-processor machine reads as 25
  ''' rather than 100.
  ''' </summary>
  Private miNumberOfProcessors As Integer = 1
  Private miCPUUsage As Integer = 0
  Private mlMemUsage As Long = 0
  ''' <summary>
  ''' Ensures a failure in the timed pass is traced only once.
  ''' </summary>
  Private mbCPUErrorLogged As Boolean = False
  ''' <summary>
  ''' Starts at Date(0), so the first timed pass already passes the one-minute check and writes a
  ''' summary.
  ''' </summary>
  Private mdLastSave As Date = New Date(0)

#Region " Constructor "

  ''' <summary>
  ''' Counters are created before the thread starts because the thread calls NextSample on them
  ''' without checking for Nothing.
  ''' </summary>
  Friend Sub New()
    CreateWriteCounters()
    StartCPU()
  End Sub

#End Region

#Region " Initialisation "

  ''' <summary>
  ''' Only stops the sampling thread; the counters are plain objects with nothing to release.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    StopCPU()
  End Sub

  ''' <summary>
  ''' On any exception the remaining counters stay Nothing; the raise methods check for that, while
  ''' the sampling thread's timed pass would then fail and stop.
  ''' </summary>
  Private Sub CreateWriteCounters()
    Try
      Trace.WriteLine("Performance::CreateWriteCounters Creating Counters", "T4API")

      ' Gauges report their current value at each sample; ActivityRate counters report how much
      ' they grew since the previous sample.
      moPingTime = New Counter(mcsPingTime, PerformanceCtrType.Gauge)
      moMarketCount = New Counter(mcsMarketCount, PerformanceCtrType.Gauge)
      moMarketUpdates = New Counter(mcsMarketUpdates, PerformanceCtrType.ActivityRate)
      moAccountCount = New Counter(mcsAccountCount, PerformanceCtrType.Gauge)
      moAccountUpdates = New Counter(mcsAccountUpdates, PerformanceCtrType.ActivityRate)
      moOrderUpdates = New Counter(mcsOrderUpdates, PerformanceCtrType.ActivityRate)
      moOrderSubmissionSpeed = New Counter(mcsOrderSubmissionSpeed, PerformanceCtrType.Gauge)
      moOrderRevisionSpeed = New Counter(mcsOrderRevisionSpeed, PerformanceCtrType.Gauge)
      moOrderPullSpeed = New Counter(mcsOrderPullSpeed, PerformanceCtrType.Gauge)

      ' Explicitly zeroes every counter, so the first samples start from a known value.
      moPingTime.Value = 0
      moMarketCount.Value = 0
      moMarketUpdates.Value = 0
      moAccountCount.Value = 0
      moAccountUpdates.Value = 0
      moOrderUpdates.Value = 0
      moOrderSubmissionSpeed.Value = 0
      moOrderRevisionSpeed.Value = 0
      moOrderPullSpeed.Value = 0

      Trace.WriteLine("Performance::CreateWriteCounters Created Counters", "T4API")
    Catch ex As Exception
      Trace.WriteLine("Performance::CreateWriteCounters Error: " & ex.Message, "Warning")

    End Try
  End Sub

#End Region

#Region " Raise Counters "

  ''' <summary>
  ''' Overwrites the gauge, so only the last ping before a sample is seen by that sample.
  ''' </summary>
  Public Sub UpdatePingTime(ByVal piPingTime As Integer)
    If moPingTime IsNot Nothing Then
      moPingTime.Value = piPingTime
    End If
  End Sub

  ''' <summary>
  ''' Each call adds one; the next NextSample turns the growth into an updates-per-interval figure
  ''' and re-baselines.
  ''' </summary>
  Public Sub IncrementMarketUpdates()
    If moMarketUpdates IsNot Nothing Then moMarketUpdates.Increment()
  End Sub

  Public Sub IncrementAccountUpdates()
    If moAccountUpdates IsNot Nothing Then moAccountUpdates.Increment()
  End Sub

  Public Sub IncrementOrderUpdates()
    If moOrderUpdates IsNot Nothing Then moOrderUpdates.Increment()
  End Sub

  ''' <summary>
  ''' Increment and Decrement must be paired by callers, because the gauge keeps the running count
  ''' and is never clamped at zero.
  ''' </summary>
  Public Sub IncrementAccountCount()
    If moAccountCount IsNot Nothing Then moAccountCount.Increment()
  End Sub

  Public Sub DecrementAccountCount()
    If moAccountCount IsNot Nothing Then moAccountCount.Decrement()
  End Sub

  Public Sub IncrementMarketCount()
    If moMarketCount IsNot Nothing Then moMarketCount.Increment()
  End Sub

  Public Sub DecrementMarketCount()
    If moMarketCount IsNot Nothing Then moMarketCount.Decrement()
  End Sub

  ''' <summary>
  ''' Routes the speed to one of three gauges by response kind; other ResponsePending values change
  ''' nothing, and any exception, such as a counter left Nothing by CreateWriteCounters, is
  ''' swallowed.
  ''' </summary>
  Public Sub UpdateOrderSpeed(ByVal plSpeed As Long, ByVal psExchangeID As String, ByVal penResponse As ResponsePending)
    Try
      Select Case penResponse
        Case ResponsePending.Submission
          moOrderSubmissionSpeed.Value = plSpeed

        Case ResponsePending.Revision
          moOrderRevisionSpeed.Value = plSpeed

        Case ResponsePending.Pull
          moOrderPullSpeed.Value = plSpeed

      End Select
    Catch ex As Exception
      ' Do nothing
    End Try
  End Sub
#End Region

#Region " CPU Monitoring "
  ''' <summary>
  ''' Last computed CPU percentage, capped at 100; stays 0 until the second timed pass produces a
  ''' reading.
  ''' </summary>
  Public ReadOnly Property CPUUsage As Integer
    Get
      Return miCPUUsage
    End Get
  End Property

  ''' <summary>
  ''' Errors are only traced, so a failed start leaves the thread unstarted and CPUUsage at 0.
  ''' </summary>
  Private Sub StartCPU()
    Try
      moProcess = Process.GetCurrentProcess()
      ' A missing, non-numeric or non-positive value keeps the default of one processor.
      Dim siProcs As String = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
      If IsNumeric(siProcs) Then
        If Convert.ToInt32(siProcs) > 0 Then
          miNumberOfProcessors = Convert.ToInt32(siProcs)
        End If
      End If

      ' Sets the interval start before the thread runs, so the first timed pass happens about
      ' miTimer after construction.
      mdLastTimer = HighResolutionDateTime.Now
      moCPUThread = ThreadUtil.CreateThread(AddressOf OnCPUThread, "Performance::Performance")
      moCPUThread.Start()
    Catch ex As Exception
      Trace.WriteLine("Performance::StartCPU Error: " & ex.ToString, "Error")

    End Try
  End Sub

  ''' <summary>
  ''' The flag is set first so the loop can leave on its own before ThreadUtil.StopThread acts on
  ''' the thread.
  ''' </summary>
  Private Sub StopCPU()
    mbStopping = True
    ThreadUtil.StopThread(moCPUThread)
  End Sub

  ''' <summary>
  ''' Loops until stopped or until a timed pass fails; the thread reference is cleared on exit.
  ''' </summary>
  Private Sub OnCPUThread()
    Try
      While Not mbStopping
        Dim sReport As String

        ' Check if we have to perform a timed action.
        If HighResolutionDateTime.Now >= mdLastTimer.AddMilliseconds(miTimer) Then
          Try
            ' Without Refresh the Process object would keep returning cached processor time and
            ' working set.
            moProcess.Refresh()

            Dim tNow As TimeSpan = moProcess.TotalProcessorTime

            ' The first reading only records a baseline, because a percentage needs two
            ' processor-time readings.
            If mtLastCPUTicks.Ticks = 0 Then
              ' First time, then don't do anything!
              mtLastCPUTicks = tNow
              mdLastTimer = HighResolutionDateTime.Now
            Else
              ' Percentage is CPU time used over wall time elapsed, rounded, then split across
              ' processors: 1234 ms CPU over 1000 ms wall gives 123.4 + 0.5 = 123.9, converted to
              ' 124, and divided by 4 processors gives 31. The Math.Max avoids dividing by zero.
              Dim iCPU As Integer = Convert.ToInt32(Convert.ToInt32(tNow.Subtract(mtLastCPUTicks).TotalMilliseconds * 100.0 / Math.Max(1.0, HighResolutionDateTime.Now.Subtract(mdLastTimer).TotalMilliseconds) + 0.5) / miNumberOfProcessors)
              ' The timer advances on every timed pass, including the first, so each CPU figure
              ' covers the time since the previous CPU reading.
              mdLastTimer = HighResolutionDateTime.Now

              ' Caps the figure in case rounding or timer jitter pushes it above 100.
              miCPUUsage = Math.Min(100, iCPU)
              mtLastCPUTicks = tNow

            End If

            ' Working set in whole megabytes, for example 157,286,400 bytes gives 150.
            mlMemUsage = Convert.ToInt64(moProcess.WorkingSet64 / (1024 * 1024))
            ' Builds the managed-heap size in megabytes followed by the collection count of each
            ' GC generation, from 0 up to GC.MaxGeneration.
            sReport = String.Format("GCMem: {0:#,###,##0}mb", GC.GetTotalMemory(False) / (1024 * 1024))
            For i As Integer = 0 To GC.MaxGeneration
              sReport = String.Format("{0}, GCGen{1}: {2}", sReport, i, GC.CollectionCount(i))
            Next
            ' The per-second CPU and memory line is suppressed while a debugger is attached and
            ' when performance tracing is off.
            If Not Debugger.IsAttached AndAlso Tracing.TracePerformance Then
              Trace.WriteLine(String.Format("Performance::OnCPUThread CPU Usage: [{1}%], Memory Usage: {2:#,###,##0}mb, {3}", String.Empty, miCPUUsage, mlMemUsage, sReport), "T4API")
            End If

            ' Every counter is sampled on each timed pass, so ActivityRate samples are
            ' per-interval counts, roughly per second.
            moPingTime.NextSample()
            moMarketCount.NextSample()
            moMarketUpdates.NextSample()
            moAccountCount.NextSample()
            moAccountUpdates.NextSample()
            moOrderUpdates.NextSample()
            moOrderSubmissionSpeed.NextSample()
            moOrderRevisionSpeed.NextSample()
            moOrderPullSpeed.NextSample()

            ' Once a minute the summary is traced (if enabled) and the statistics reset, so High,
            ' Low and Average cover about the last minute of samples.
            If mdLastSave.AddMinutes(1) <= HighResolutionDateTime.Now Then
              If Tracing.TracePerformance Then
                Trace.WriteLine("Performance::OnCPUThread" & vbCrLf &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moPingTime.Name, moPingTime.Instance, moPingTime.Sample, moPingTime.HighValue, moPingTime.LowValue, moPingTime.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketCount.Name, moMarketCount.Instance, moMarketCount.Sample, moMarketCount.HighValue, moMarketCount.LowValue, moMarketCount.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moMarketUpdates.Name, moMarketUpdates.Instance, moMarketUpdates.Sample, moMarketUpdates.HighValue, moMarketUpdates.LowValue, moMarketUpdates.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountCount.Name, moAccountCount.Instance, moAccountCount.Sample, moAccountCount.HighValue, moAccountCount.LowValue, moAccountCount.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moAccountUpdates.Name, moAccountUpdates.Instance, moAccountUpdates.Sample, moAccountUpdates.HighValue, moAccountUpdates.LowValue, moAccountUpdates.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderUpdates.Name, moOrderUpdates.Instance, moOrderUpdates.Sample, moOrderUpdates.HighValue, moOrderUpdates.LowValue, moOrderUpdates.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderSubmissionSpeed.Name, moOrderSubmissionSpeed.Instance, moOrderSubmissionSpeed.Sample, moOrderSubmissionSpeed.HighValue, moOrderSubmissionSpeed.LowValue, moOrderSubmissionSpeed.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderRevisionSpeed.Name, moOrderRevisionSpeed.Instance, moOrderRevisionSpeed.Sample, moOrderRevisionSpeed.HighValue, moOrderRevisionSpeed.LowValue, moOrderRevisionSpeed.Average, vbCrLf) &
                                String.Format("Counter: {0}\{1}, Sample: {2}, High: {3}, Low: {4}, Average: {5}{6}", moOrderPullSpeed.Name, moOrderPullSpeed.Instance, moOrderPullSpeed.Sample, moOrderPullSpeed.HighValue, moOrderPullSpeed.LowValue, moOrderPullSpeed.Average, vbCrLf))
              End If
              ' Reset happens even when tracing is off, keeping each window about a minute long.
              moPingTime.ResetHighLow()
              moMarketCount.ResetHighLow()
              moMarketUpdates.ResetHighLow()
              moAccountCount.ResetHighLow()
              moAccountUpdates.ResetHighLow()
              moOrderUpdates.ResetHighLow()
              moOrderSubmissionSpeed.ResetHighLow()
              moOrderRevisionSpeed.ResetHighLow()
              moOrderPullSpeed.ResetHighLow()
              mdLastSave = HighResolutionDateTime.Now
            End If

          Catch ex As Exception
            ' Any error in a timed pass ends the loop, so CPU usage and counter samples stop
            ' updating for the rest of the object's life.
            If Not mbCPUErrorLogged Then
              mbCPUErrorLogged = True
              Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, "Error")
            End If
            Exit While
          End Try
        End If

        ' Sets how quickly the loop notices mbStopping and the end of an interval.
        Thread.Sleep(100)
      End While

      Exit Sub

    Catch ex As Exception
      Trace.WriteLine("Performance::OnCPUThread Error: " & ex.ToString, "Error")

    Finally
      ' Runs on both the normal and the error exit, so the thread field is cleared in every case.
      moCPUThread = Nothing

    End Try

  End Sub
#End Region

#Region " Counter "

  ''' <summary>
  ''' Keeps a raw value plus per-window sample statistics; sampling, not the raise calls, decides
  ''' what the reported figures mean.
  ''' </summary>
  Private Class Counter
    Public ReadOnly Name As String
    Public ReadOnly CounterType As PerformanceCtrType
    Public ReadOnly Instance As String
    ''' <summary>
    ''' Multiplier applied when reading Sample, HighValue, LowValue and Average; the constructor
    ''' defaults it to 1, and every counter here keeps that default.
    ''' </summary>
    Public ReadOnly Factor As Double

    ' Counter Setup
    Public Sub New(ByVal psName As String, ByVal penType As PerformanceCtrType, Optional ByVal psInstance As String = "_Total", Optional ByVal pdblFactor As Double = 1)
      Name = psName
      CounterType = penType
      Instance = psInstance
      Factor = pdblFactor
    End Sub

    ' Value Updates
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Raw value changed by callers; never reset by sampling.
    ''' </summary>
    Private mlCurrentValue As Long = 0
#Enable Warning IDE1006 ' Naming Styles
    Public Sub Increment()
      mlCurrentValue += 1
    End Sub

    ''' <summary>
    ''' Adds an arbitrary amount; a negative count lowers the value.
    ''' </summary>
    Public Sub IncrementBy(ByVal plCount As Long)
      mlCurrentValue += plCount
    End Sub

    Public Sub Decrement()
      mlCurrentValue -= 1
    End Sub

    Public Property Value As Long
      Get
        Return mlCurrentValue
      End Get
      Set(ByVal value As Long)
        mlCurrentValue = value
      End Set
    End Property

    ' Create a new Sample
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Baseline for rate counters: ActivityRate moves it on each sample, RateOfCount only on
    ''' ResetHighLow.
    ''' </summary>
    Private mlLastValue As Long = 0
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
    Private mlSample As Long = 0
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Turns the raw value into one sample according to the counter type, folds it into the window
    ''' statistics and returns it unscaled.
    ''' </summary>
    Public Function NextSample() As Long
      Dim lSample As Long = 0
      Select Case CounterType
        Case PerformanceCtrType.ActivityRate
          ' Growth since the last sample: value 120 with baseline 100 gives 20 and the baseline
          ' becomes 120. A value that fell gives 0.
          lSample = Math.Max(0, mlCurrentValue - mlLastValue)
          mlLastValue = mlCurrentValue

        Case PerformanceCtrType.RateOfCount
          ' Growth since the last reset, because the baseline stays put here: after reset at 50,
          ' values 60 then 75 sample as 10 then 25.
          lSample = Math.Max(0, mlCurrentValue - mlLastValue)

        Case Else
          ' Gauges and any other type sample the raw value directly.
          lSample = mlCurrentValue

      End Select
      ' A high of zero is taken to mean no sample yet in this window, so both high and low are
      ' then set from the current sample.
      If mlHigh = 0 Then
        mlHigh = lSample
        mlLow = lSample
      Else
        If lSample > mlHigh Then
          mlHigh = lSample
        End If
        If lSample < mlLow Then
          mlLow = lSample
        End If
      End If
      ' Feeds Average; both totals are cleared by ResetHighLow.
      mlSampleCount += 1
      mlSampleTotal += lSample
      mlSample = lSample
      Return lSample
    End Function
#Disable Warning IDE1006 ' Naming Styles
    Private mlHigh As Long = 0
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
    Private mlLow As Long = 0
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Most recent sample scaled by Factor and rounded to a Long.
    ''' </summary>
    Public ReadOnly Property Sample As Long
      Get
        Return Convert.ToInt64(mlSample * Factor)
      End Get
    End Property

    Public ReadOnly Property HighValue As Long
      Get
        Return Convert.ToInt64(mlHigh * Factor)
      End Get
    End Property

    Public ReadOnly Property LowValue As Long
      Get
        Return Convert.ToInt64(mlLow * Factor)
      End Get
    End Property
#Disable Warning IDE1006 ' Naming Styles
    Private mlSampleTotal As Long = 0
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
    Private mlSampleCount As Long = 0
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Scaled mean of the window, e.g. samples 10, 20 and 30 give 60 / 3 = 20; with no samples the
    ''' divisor becomes 1, giving 0.
    ''' </summary>
    Public ReadOnly Property Average As Long
      Get
        Return Convert.ToInt64(mlSampleTotal * Factor / Math.Max(1L, mlSampleCount))
      End Get
    End Property

    ''' <summary>
    ''' Starts a new statistics window without touching the raw value.
    ''' </summary>
    Public Sub ResetHighLow()
      mlHigh = 0
      mlLow = 0
      mlSampleCount = 0
      mlSampleTotal = 0
      ' Re-baselines RateOfCount so its samples count from this reset; ActivityRate is already
      ' re-baselined on each sample.
      If CounterType = PerformanceCtrType.RateOfCount Then
        mlLastValue = mlCurrentValue
      End If
    End Sub

    ''' <summary>
    ''' Maps to a Windows counter kind: ActivityRate becomes a per-second rate, every other type a
    ''' plain item count.
    ''' </summary>
    Friend ReadOnly Property PerformanceCounterType As System.Diagnostics.PerformanceCounterType
      Get
        Select Case CounterType
          Case PerformanceCtrType.ActivityRate : Return System.Diagnostics.PerformanceCounterType.RateOfCountsPerSecond32
          Case Else : Return System.Diagnostics.PerformanceCounterType.NumberOfItems32
        End Select
      End Get
    End Property

  End Class

#End Region

End Class

#Region " PerformanceMonitor "
''' <summary>
''' Exposes server trace data to API users: it subscribes through the host and raises one event per
''' recognised trace message.
''' </summary>
Public Class PerformanceMonitor
  Implements IDisposable

#Region " TraceMessage "
  ''' <summary>
  ''' Handlers receive a wrapper built fresh for each incoming message.
  ''' </summary>
  Public Delegate Sub TraceMessageEventHandler(poMessage As TraceMessageData)
  Public Event TraceMessage As TraceMessageEventHandler
  ''' <summary>
  ''' An exception from a subscriber is traced and swallowed, so a failing handler does not reach
  ''' the caller of ProcessTrace.
  ''' </summary>
  Private Sub RaiseTraceMessage(ByVal poMessage As TraceMessageData)
    Try
      RaiseEvent TraceMessage(poMessage)
    Catch ex As Exception
      Trace.WriteLine("PerformanceMonitor::RaiseTraceMessage Error: " & ex.ToString, "Error")
    End Try
  End Sub
#End Region

#Region " TracePerformance "
  Public Delegate Sub TracePerformanceEventHandler(poPerf As TracePerformanceData)
  Public Event TracePerformance As TracePerformanceEventHandler
  ''' <summary>
  ''' Same exception handling as RaiseTraceMessage, for performance snapshots.
  ''' </summary>
  Private Sub RaiseTracePerformance(ByVal poPerf As TracePerformanceData)
    Try
      RaiseEvent TracePerformance(poPerf)
    Catch ex As Exception
      Trace.WriteLine("PerformanceMonitor::RaiseTracePerformance Error: " & ex.ToString, "Error")
    End Try
  End Sub
#End Region

#Region " TracePortStatus "
  Public Delegate Sub TracePortStatusEventHandler(poPerf As TracePortStatusData)
  Public Event TracePortStatus As TracePortStatusEventHandler
  ''' <summary>
  ''' Same exception handling, for port status updates.
  ''' </summary>
  Private Sub RaiseTracePortStatus(ByVal poPerf As TracePortStatusData)
    Try
      RaiseEvent TracePortStatus(poPerf)
    Catch ex As Exception
      Trace.WriteLine("PerformanceMonitor::RaiseTracePortStatus Error: " & ex.ToString, "Error")
    End Try
  End Sub
#End Region

  ''' <summary>
  ''' Connection used to send subscription messages; also returned by the Host property.
  ''' </summary>
  Private moHost As Host
  ''' <summary>
  ''' Remembers that trace data was requested, so the subscription can be repeated on a new
  ''' connection.
  ''' </summary>
  Private mbTraceSubscribed As Boolean = False

  ''' <summary>
  ''' At construction the flag is still False, so InitialiseConnectionData sends nothing here.
  ''' </summary>
  Friend Sub New(poHost As Host)
    moHost = poHost
    InitialiseConnectionData()
  End Sub

  ''' <summary>
  ''' Holds no resources of its own; event handlers stay attached.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do nothing
  End Sub

  ''' <summary>
  ''' Sends the subscription at most once per instance; later calls do nothing.
  ''' </summary>
  Public Sub SubscribeTrace()
    If Not mbTraceSubscribed Then
      mbTraceSubscribed = True
      Dim oSub As New MsgTraceSubscribe
      moHost.SendMessage(oSub, False)
    End If
  End Sub

  ''' <summary>
  ''' Re-sends the subscription only if SubscribeTrace was called before, so trace data resumes
  ''' after the connection is re-established.
  ''' </summary>
  Friend Sub InitialiseConnectionData()
    If mbTraceSubscribed Then
      Dim oSub As New MsgTraceSubscribe
      moHost.SendMessage(oSub, False)
    End If
  End Sub

  Friend Sub DeInitialiseConnectionData()
    ' Do nothing
  End Sub

  ''' <summary>
  ''' Read-only view of one trace message; the constructor's DirectCast throws if given another
  ''' message type.
  ''' </summary>
  Public Class TraceMessageData
    Private moMsg As MsgTraceMessage

    Friend Sub New(poMessage As Message)
      moMsg = DirectCast(poMessage, MsgTraceMessage)
    End Sub
    Public ReadOnly Property MachineName() As String
      Get
        Return moMsg.MachineName
      End Get
    End Property
    Public ReadOnly Property Category() As String
      Get
        Return moMsg.Category
      End Get
    End Property
    Public ReadOnly Property Message() As String
      Get
        Return moMsg.Message
      End Get
    End Property
    Public ReadOnly Property MessageID() As String
      Get
        Return moMsg.MessageID
      End Get
    End Property
    Public ReadOnly Property Thread() As String
      Get
        Return moMsg.Thread
      End Get
    End Property
    Public ReadOnly Property Time() As Date
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property TraceFile() As String
      Get
        Return moMsg.TraceFile
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Wraps a multi-server performance message; Count and Item expose its per-server entries.
  ''' </summary>
  Public Class TracePerformanceData
    Private moMsg As MsgTracePerformanceMulti

    Friend Sub New(poMessage As Message)
      moMsg = DirectCast(poMessage, MsgTracePerformanceMulti)
    End Sub
    Public ReadOnly Property Count() As Integer
      Get
        Return moMsg.Count
      End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As TracePerformanceServer
      Get
        ' Builds a new wrapper on every access, so two reads of the same index give distinct
        ' objects over the same message.
        Return New TracePerformanceServer(moMsg(index))
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Read-only view of one server's performance figures taken from a single entry of the multi
  ''' message.
  ''' </summary>
  Public Class TracePerformanceServer
    Private moMsg As MsgTracePerformance

    Friend Sub New(poMessage As Message)
      moMsg = DirectCast(poMessage, MsgTracePerformance)
    End Sub
    Public ReadOnly Property MachineName() As String
      Get
        Return moMsg.MachineName
      End Get
    End Property
    Public ReadOnly Property Group() As String
      Get
        Return moMsg.Group
      End Get
    End Property
    Public ReadOnly Property AvailableMemory() As Single
      Get
        Return moMsg.AvailableMemory
      End Get
    End Property
    ''' <summary>
    ''' Returns the message's Connections value under the name Connections2.
    ''' </summary>
    Public ReadOnly Property Connections2() As Long
      Get
        Return moMsg.Connections
      End Get
    End Property
    Public ReadOnly Property MaxConnections() As Long
      Get
        Return moMsg.MaxConnections
      End Get
    End Property
    Public ReadOnly Property CPUUsage() As Single
      Get
        Return moMsg.CPUUsage
      End Get
    End Property
    Public ReadOnly Property CPUFreqUsage() As Single
      Get
        Return moMsg.CPUFreqUsage
      End Get
    End Property
    Public ReadOnly Property MemoryUsage() As Single
      Get
        Return moMsg.MemoryUsage
      End Get
    End Property
    Public ReadOnly Property NICBandwidth() As Single
      Get
        Return moMsg.NICBandwidth
      End Get
    End Property
    Public ReadOnly Property NICUsage() As Single
      Get
        Return moMsg.NICUsage
      End Get
    End Property
    Public ReadOnly Property NumberOfCPUs() As Integer
      Get
        Return moMsg.NumberOfCPUs
      End Get
    End Property
    Public ReadOnly Property SystemThreads() As Single
      Get
        Return moMsg.SystemThreads
      End Get
    End Property
    Public ReadOnly Property Time() As Date
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property Ping() As Long
      Get
        Return moMsg.Ping
      End Get
    End Property
    Public ReadOnly Property PingStatus() As String
      Get
        Return moMsg.PingStatus
      End Get
    End Property
    Public ReadOnly Property Connected() As Boolean
      Get
        Return moMsg.Connected
      End Get
    End Property
    Public ReadOnly Property UDPDatagramsReceived() As Long
      Get
        Return moMsg.UDPDatagramsReceived
      End Get
    End Property
    Public ReadOnly Property UDPDatagramsSent() As Long
      Get
        Return moMsg.UDPDatagramsSent
      End Get
    End Property
    Public ReadOnly Property UDPDatagramsErrors() As Long
      Get
        Return moMsg.UDPDatagramsErrors
      End Get
    End Property
    Public ReadOnly Property UDPListeners() As Integer
      Get
        Return moMsg.UDPListeners
      End Get
    End Property
    Public ReadOnly Property IPReceivedPackets() As Long
      Get
        Return moMsg.IPReceivedPackets
      End Get
    End Property
    Public ReadOnly Property IPReceivedDiscards() As Long
      Get
        Return moMsg.IPReceivedDiscards
      End Get
    End Property
    Public ReadOnly Property IPSentPackets() As Long
      Get
        Return moMsg.IPSentPackets
      End Get
    End Property
    Public ReadOnly Property IPSentDiscards() As Long
      Get
        Return moMsg.IPSentDiscards
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Read-only view of one network port status message.
  ''' </summary>
  Public Class TracePortStatusData
    Private moMsg As MsgTracePortStatus

    Friend Sub New(poMessage As Message)
      moMsg = DirectCast(poMessage, MsgTracePortStatus)
    End Sub
    Public ReadOnly Property Time() As Date
      Get
        Return moMsg.Time
      End Get
    End Property
    Public ReadOnly Property InOctetsPerSecond() As Long
      Get
        Return moMsg.InOctetsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutOctetsPerSecond() As Long
      Get
        Return moMsg.OutOctetsPerSecond
      End Get
    End Property
    ''' <summary>
    ''' The in and out packet figures come from the message's InU and OutU fields; the M fields are
    ''' exposed separately below.
    ''' </summary>
    Public ReadOnly Property InPacketsPerSecond() As Long
      Get
        Return moMsg.InUPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutPacketsPerSecond() As Long
      Get
        Return moMsg.OutUPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property InMPacketsPerSecond() As Long
      Get
        Return moMsg.InMPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutMPacketsPerSecond() As Long
      Get
        Return moMsg.OutMPacketsPerSecond
      End Get
    End Property
    Public ReadOnly Property OctetPerSecondLimit() As Long
      Get
        Return moMsg.OctetPerSecondLimit
      End Get
    End Property
    Public ReadOnly Property InErrorsPerSecond() As Long
      Get
        Return moMsg.InErrorsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutErrorsPerSecond() As Long
      Get
        Return moMsg.OutErrorsPerSecond
      End Get
    End Property
    Public ReadOnly Property OutQueueDropsPerSecond() As Long
      Get
        Return moMsg.OutQueueDropsPerSecond
      End Get
    End Property
    Public ReadOnly Property PortName() As String
      Get
        Return moMsg.PortName
      End Get
    End Property
    Public ReadOnly Property PortDescription() As String
      Get
        Return moMsg.PortDescription
      End Get
    End Property
    Public ReadOnly Property Group() As String
      Get
        Return moMsg.Group
      End Get
    End Property
    Public ReadOnly Property PortStatus() As PortStatus
      Get
        Return moMsg.PortStatus
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Dispatches on message type; any other message type is ignored without raising an event.
  ''' </summary>
  Friend Sub ProcessTrace(poMessage As Message)
    Select Case poMessage.MessageType
      Case MessageType.TraceMessage
        RaiseTraceMessage(New TraceMessageData(poMessage))

      Case MessageType.TracePerformanceMulti
        RaiseTracePerformance(New TracePerformanceData(poMessage))

      Case MessageType.TracePortStatus
        RaiseTracePortStatus(New TracePortStatusData(poMessage))

    End Select
  End Sub

  ''' <summary>
  ''' The host this monitor sends its subscriptions through.
  ''' </summary>
  Public ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property

End Class
#End Region
