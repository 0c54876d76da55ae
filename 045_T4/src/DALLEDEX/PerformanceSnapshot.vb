' Builds one-line performance reports with machine-wide CPU, process CPU and the calling thread's
' processor time. Each instance owns two PerformanceCounter objects, created and primed in the
' constructor and released by Dispose. It also keeps a dictionary of the last thread times it saw,
' so repeated GetCurrentPerformance calls from the same thread on the same instance also report
' the time used since the previous call. The dictionary is read and updated under a lock.
Imports System.Text

Namespace T4
Public Class PerformanceSnapshot
  Implements IDisposable

  Private msObjectID As String
  Private msIdentifier As String
  Private moTotCPUPerformanceCounter As System.Diagnostics.PerformanceCounter
  Private moProcessCPUPerformanceCounter As System.Diagnostics.PerformanceCounter
  Private mdThreadCPUUsage As Dictionary(Of Integer, System.Tuple(Of Long, Long))

  Public Sub New()
    msObjectID = Guid.NewGuid().ToString()
    msIdentifier = vbNullString
    moTotCPUPerformanceCounter = New System.Diagnostics.PerformanceCounter("Processor", "% Processor Time", "_Total")
    moProcessCPUPerformanceCounter = New System.Diagnostics.PerformanceCounter("Process", "% Processor Time", Diagnostics.Process.GetCurrentProcess().ProcessName)
    mdThreadCPUUsage = New Dictionary(Of Integer, Tuple(Of Long, Long))()
    ' Rate counters return 0 on their first NextValue call, so both are read once here and the
    ' results discarded. This gives the first real reading a baseline.
    GetCPUTotal()
    GetCPUProcess()
  End Sub

  Public Sub New(psIdentifier As String)
    msObjectID = Guid.NewGuid().ToString()
    msIdentifier = vbNullString
    ' A blank or Nothing identifier stays Nothing, and the ID section is then left out of the
    ' report.
    If Not String.IsNullOrWhiteSpace(psIdentifier) Then
      msIdentifier = psIdentifier
    End If
    moTotCPUPerformanceCounter = New System.Diagnostics.PerformanceCounter("Processor", "% Processor Time", "_Total")
    moProcessCPUPerformanceCounter = New System.Diagnostics.PerformanceCounter("Process", "% Processor Time", Diagnostics.Process.GetCurrentProcess().ProcessName)
    mdThreadCPUUsage = New Dictionary(Of Integer, Tuple(Of Long, Long))()
    GetCPUTotal()
    GetCPUProcess()
  End Sub

  ReadOnly Property ObjectID As String
    Get
      Return msObjectID
    End Get
  End Property

  Public Function GetCPUTotal() As Double
    Return moTotCPUPerformanceCounter.NextValue()
  End Function

  Public Function GetCPUProcess() As Double
    ' A process's % Processor Time adds up across cores and can pass 100. Dividing by the core
    ' count scales it to the whole machine: 200 on 4 cores gives 50.
    Return moProcessCPUPerformanceCounter.NextValue() / Environment.ProcessorCount
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    moTotCPUPerformanceCounter.Dispose()
    moProcessCPUPerformanceCounter.Dispose()
  End Sub

  ''' <summary>
  ''' The OS thread id is needed because ProcessThread.Id holds native ids, which differ from
  ''' managed thread ids.
  ''' </summary>
  Private Declare Function GetCurrentWin32ThreadId Lib "Kernel32" Alias "GetCurrentThreadId" () As Integer

  Public Function GetCurrentPerformance() As String
    Dim sb As New StringBuilder()
    Try

      sb.Append("Time [")
      sb.Append(HighResolutionDateTime.Now.ToString("HH:mm:ss.fff"))
      sb.Append("] ")
      If Not String.IsNullOrWhiteSpace(msIdentifier) Then
        sb.Append("ID [")
        sb.Append(msIdentifier)
        sb.Append("] ")
      End If
      sb.Append("CPUP [")
      sb.Append(GetCPUProcess().ToString("F"))
      sb.Append("] ")
      sb.Append("CPUT [")
      sb.Append(GetCPUTotal().ToString("F"))
      sb.Append("] ")
      For Each XThread As ProcessThread In Process.GetCurrentProcess().Threads
        ' Only the thread that called this method is reported, and the loop stops at its match.
        If XThread.Id = GetCurrentWin32ThreadId() Then
          sb.Append("ThUID [")
          sb.Append(XThread.Id.ToString())
          sb.Append("] ")
          sb.Append("ThPT [")
          sb.Append(XThread.TotalProcessorTime.Ticks.ToString())
          sb.Append(" t ")
          sb.Append(XThread.TotalProcessorTime.ToString())
          sb.Append(" u ")
          sb.Append(XThread.UserProcessorTime.ToString())
          sb.Append("]")
          ' The first call on a thread has no stored entry, so no ThPTD delta is shown. For
          ' example, stored (1200000, 900000) and current (1350000, 1000000) give "ThPTD [t0150000
          ' u 0100000]", in 100-nanosecond ticks zero-padded to seven digits.
          SyncLock mdThreadCPUUsage
          If mdThreadCPUUsage.ContainsKey(XThread.Id) Then
            sb.Append(" ThPTD [t")
            sb.Append((XThread.TotalProcessorTime.Ticks - mdThreadCPUUsage.Item(XThread.Id).Item1).ToString("D7"))
            sb.Append(" u ")
            sb.Append((XThread.UserProcessorTime.Ticks - mdThreadCPUUsage.Item(XThread.Id).Item2).ToString("D7"))
            sb.Append("]")
          End If
          mdThreadCPUUsage.Item(XThread.Id) = New Tuple(Of Long, Long)(XThread.TotalProcessorTime.Ticks, XThread.UserProcessorTime.Ticks)
          End SyncLock
          Exit For
        End If
      Next

    Catch ex As Exception
      ' Any failure is written to the trace, and the report is Nothing rather than a partial line.
      Trace.WriteLine($"Definitions.PerformanceSnapshot().GetCurrentPerformance, Exception in procuring statistics: [{ex.ToString()}]", "Warning")
      Return Nothing
    End Try

    Return sb.ToString
  End Function

End Class
End Namespace
