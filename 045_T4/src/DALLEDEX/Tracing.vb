' Routes diagnostic messages to System.Diagnostics.Trace under fixed category names, with most
' kinds of message gated by a level. The level comes from two sources combined by OrElse: the
' TraceLevelSwitch config switch and an integer TraceLevel app setting read once in the shared
' constructor, so whichever allows more wins. Data and performance output each have their own
' switch, and console output has no switch at all. The TraceOnce methods suppress repeats of a key
' for an hour, for a day or for good, using a shared concurrent dictionary of expiry times.
Imports System.Configuration
Imports System.Collections.Concurrent
Imports System.Diagnostics


Namespace T4
''' <summary>
''' Several members share a value (None with Unknown, Simulated with Simulator, Production with
''' Live), so comparisons cannot tell them apart and turning such a value back into text with
''' ToString can give either name.
''' </summary>
Public Enum APIServerType
  Unknown = 0
  Live = 1
  Simulator = 2
  Test = 3
  Mirror = 4
  T500 = 5
  T500Test = 6
  T500QA = 7
    None = Unknown
    Simulated = Simulator
    Production = Live
    primary = 20
    failover1 = 21
    failover2 = 22
    rtd = 23
    ' Names 001 (MilaTro) uses: the demo and real servers of its connection radio.
    APIServerTypeDemo = Simulator
    APIServerTypeReal = Live
End Enum

Public Enum APISystem
  Unknown = 0
  API = 1
  APIPlus = 2
  FIX42 = 3
  Android = 4
  iOS = 5
  FIX42Decimal = 6
  HTTP = 7
    Configurator = 8
End Enum

Public Enum APIPriceFormat
  [Decimal] = 0
  Real = 1
  ClearingDecimal = 2
End Enum

Friend Class Tracing

  ''' <summary>
  ''' These strings are passed as the category argument of Trace.WriteLine, which listeners put
  ''' before the message. Component is the name of the assembly this code is compiled into, and it
  ''' labels info, verbose, data and console output.
  ''' </summary>
  Public Class Category
    Public Shared ReadOnly [Error] As String = "Error"
    Public Shared ReadOnly Warning As String = "Warning"
    Public Shared ReadOnly Component As String = Global.System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Public Shared ReadOnly Timing As String = "Timing"
    Public Shared ReadOnly Client As String = "Client"
    Public Shared ReadOnly System As String = "System"
    Public Shared ReadOnly EMail As String = "EMail"
    Public Shared ReadOnly SMS As String = "TxtMsg"
    Public Shared ReadOnly Support As String = "Support"
    Public Shared ReadOnly Validation As String = "Validation"
  End Class

  Private Enum TraceLevel
    None = 0      'Nothing outputs
    [Error] = 1     'Just error messages
    Warning = 2   'Error & warning messages
    Information = 3 'Info, warning & error messages
    Verbose = 4   'All messages
  End Enum

  'Turn on TraceWarning, TraceInfo & TraceVerbose with this settings (default is Error only)
  Private Shared tracingLevel As TraceLevel = TraceLevel.Error

  ''' <summary>
  ''' Read from the TraceLevelSwitch entry of the diagnostics configuration, and combined with
  ''' tracingLevel through OrElse in the Trace* properties below.
  ''' </summary>
  Private Shared ReadOnly Switch1 As New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace Data")
  ''' <summary>
  ''' The default value "1" leaves this switch enabled unless configuration sets it to 0.
  ''' </summary>
  Private Shared ReadOnly Switch_Performance As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
  ''' <summary>
  ''' Controls DataTrace only and ignores tracingLevel: it must be at Info or Verbose for data
  ''' messages to appear.
  ''' </summary>
  Private Shared ReadOnly DataSwitch As New System.Diagnostics.TraceSwitch("ChartDataTrace", "Trace Data")

  ''' <summary>
  ''' When True, error, SMS, support and formatted e-mail messages are also echoed to the console.
  ''' </summary>
  Public Shared ErrorsToConsole As Boolean = False

  ''' <summary>
  ''' Reads the TraceLevel app setting once. For example, "3" gives Information, which turns on
  ''' info, warning and error output, while a missing or non-numeric value keeps the Error default.
  ''' Integers outside 0-4 are cast as they are, so 7 passes every &gt;= test just like Verbose, and
  ''' -1 enables nothing through this source.
  ''' </summary>
  Shared Sub New()
    Dim sTraceLevel As String = ConfigurationManager.AppSettings("TraceLevel")
    Dim iTraceLevel As Integer
    If Not String.IsNullOrEmpty(sTraceLevel) AndAlso Integer.TryParse(sTraceLevel, iTraceLevel) Then
      tracingLevel = CType(iTraceLevel, TraceLevel)
    End If
  End Sub


  ''' <summary>
  ''' SMS, support and e-mail traces check no level, so they are written even when both level
  ''' sources are at None.
  ''' </summary>
  Public Shared Sub SMSTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.SMS)
    If ErrorsToConsole Then System.Console.WriteLine(message)
  End Sub

  Public Shared Sub SMSTrace(format As String, ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)
    If ErrorsToConsole Then System.Console.WriteLine(String.Format(format, args))
  End Sub

  Public Shared Sub SupportTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.Support)
    If ErrorsToConsole Then System.Console.WriteLine(message)
  End Sub

  Public Shared Sub SupportTrace(format As String, ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)
    If ErrorsToConsole Then System.Console.WriteLine(String.Format(format, args))
  End Sub

  Public Shared Sub EmailTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.EMail)
  End Sub

  Public Shared Sub EmailTrace(format As String, ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)
    If ErrorsToConsole Then System.Console.WriteLine(String.Format(format, args))
  End Sub

  ''' <summary>
  ''' The TraceOnce family writes under its category without consulting TraceError, TraceWarning or
  ''' TraceInfo; only the repeat window decides.
  ''' </summary>
  Public Shared Sub EmailTraceOnce(per As Per, key As String, format As String, ParamArray args() As Object)
    TraceOnce(per, key, Category.EMail, format, args)
  End Sub


  Public Shared Sub ErrorTrace(message As String)
    If TraceError Then
      System.Diagnostics.Trace.WriteLine(message, Category.Error)
      If ErrorsToConsole Then System.Console.WriteLine(message)
    End If
  End Sub

  Public Shared Sub ErrorTrace(format As String, ParamArray args() As Object)
    If TraceError Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)
      If ErrorsToConsole Then System.Console.WriteLine(String.Format(format, args))
    End If
  End Sub

  Public Shared Sub ErrorTraceOnce(per As Per, key As String, format As String, ParamArray args() As Object)
    TraceOnce(per, key, Category.Error, format, args)
  End Sub

  Public Shared Sub WarnTrace(message As String)
    If TraceWarning Then
      System.Diagnostics.Trace.WriteLine(message, Category.Warning)
    End If
  End Sub

  Public Shared Sub WarnTrace(format As String, ParamArray args() As Object)
    If TraceWarning Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Warning)
    End If
  End Sub

  Public Shared Sub WarnTraceOnce(per As Per, key As String, format As String, ParamArray args() As Object)
    TraceOnce(per, key, Category.Warning, format, args)
  End Sub

  Public Shared Sub ConsoleTrace(message As String)
    System.Diagnostics.Trace.WriteLine(message, Category.Component)
    ' NOTE No switch tests here and output to Console
    System.Console.WriteLine(message)
  End Sub

  Public Shared Sub ConsoleTrace(format As String, ParamArray args() As Object)
    System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    ' NOTE No switch tests here and output to Console
    System.Console.WriteLine(String.Format(format, args))
  End Sub

  Public Shared Sub InfoTrace(message As String)
    If TraceInfo Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub InfoTraceOnce(per As Per, key As String, format As String, ParamArray args() As Object)
    TraceOnce(per, key, Category.Component, format, args)
  End Sub


  Public Shared Sub InfoTrace(format As String, ParamArray args() As Object)
    If TraceInfo Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  Public Shared Sub DataTrace(message As String)
    If DataSwitch.TraceInfo Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub DataTrace(format As String, ParamArray args() As Object)
    If DataSwitch.TraceInfo Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub

  ''' <summary>
  ''' Verbose-level output. The overload that takes catagory lets the caller choose the category in
  ''' place of Component.
  ''' </summary>
  Public Shared Sub [Trace](message As String)
    If TraceVerbose Then
      System.Diagnostics.Trace.WriteLine(message, Category.Component)
    End If
  End Sub

  Public Shared Sub [Trace](message As String, catagory As String)
    If TraceVerbose Then
      System.Diagnostics.Trace.WriteLine(message, catagory)
    End If
  End Sub

  Public Shared Sub [Trace](format As String, ParamArray args() As Object)
    If TraceVerbose Then
      System.Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
    End If
  End Sub


  ''' <summary>
  ''' Each level property is True if either the config switch or the app setting allows that level,
  ''' so neither source can silence the other. For example, a switch set to Off with TraceLevel 2
  ''' still gives True here and in TraceWarning.
  ''' </summary>
  Public Shared ReadOnly Property TraceError As Boolean
    Get
      Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.Error
    End Get
  End Property

  Public Shared ReadOnly Property TraceWarning As Boolean
    Get
      Return Switch1.TraceWarning OrElse tracingLevel >= TraceLevel.Warning
    End Get
  End Property

  Public Shared ReadOnly Property TraceInfo As Boolean
    Get
      Return Switch1.TraceInfo OrElse tracingLevel >= TraceLevel.Information
    End Get
  End Property

  Public Shared ReadOnly Property TraceVerbose As Boolean
    Get
      Return Switch1.TraceVerbose OrElse tracingLevel >= TraceLevel.Verbose
    End Get
  End Property

  ''' <summary>
  ''' True when the performance switch is on or a debugger is attached; given the "1" default above,
  ''' it is True unless configuration turns the switch off.
  ''' </summary>
  Public Shared ReadOnly Property TracePerformance As Boolean
    Get
      Return Switch_Performance.Enabled OrElse Debugger.IsAttached
    End Get
  End Property


  ''' <summary>
  ''' Maps each TraceOnce key to the time its suppression ends. Keys are shared across all
  ''' categories, so a key used with ErrorTraceOnce also suppresses the same key in InfoTraceOnce.
  ''' </summary>
  Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, Date)

  ''' <summary>
  ''' A message is written only when its key is unknown or the stored expiry has passed. For
  ''' example, a key first seen with Per.Hour is written and stored with now plus one hour; calls
  ''' within that hour are skipped, and the first call after it writes again and starts a new
  ''' window. Any period other than Hour or Day stores Date.MaxValue, so that key is written only
  ''' once.
  ''' </summary>
  Private Shared Sub TraceOnce(period As Per, key As String, categoryName As String, format As String, ParamArray args() As Object)

    Dim expires As Date = Date.Now
    If Not TraceOnceEvents.TryGetValue(key, expires) OrElse expires <= Date.Now Then

      Select Case period
        Case Per.Hour
          expires = Date.Now.AddHours(1)
        Case Per.Day
          expires = Date.Now.AddDays(1)
        Case Else
          expires = Date.MaxValue
      End Select
      ' AddOrUpdate stores the new expiry whether or not the key already existed, which replaces
      ' an expiry that has passed.
      TraceOnceEvents.AddOrUpdate(key, expires, Function(k, v) expires)

      System.Diagnostics.Trace.WriteLine(String.Format(format, args), categoryName)
    End If

  End Sub


  ''' <summary>
  ''' The private constructor stops instances being created, so the class is used only through its
  ''' shared members.
  ''' </summary>
  Private Sub New()
  End Sub

End Class

End Namespace
