' Writes diagnostic text to System.Diagnostics.Trace listeners under a category label, and some
' variants also echo it to the console. Error, warning, info and verbose output is gated by the
' TraceError, TraceWarning, TraceInfo and TraceVerbose properties. Each of these is true when
' either the TraceLevelSwitch switch or the TraceLevel app setting, read once in the shared
' constructor, reaches that level. The TraceOnce variants skip those gates and instead throttle by
' key through a shared dictionary of next-allowed times. SMS, support, email and console traces
' ignore the level entirely, and data traces depend on their own switch.
Imports System.Configuration
Imports System.Reflection
Imports System.Collections.Concurrent

''' <summary>
''' Central tracing class.   Traces through this class will be tagged with the component name to allow easy filtering of log files.
''' </summary>
Friend Class Tracing
    ''' <summary>
    ''' The values run 0 to 4 in order, so the &gt;= tests below mean "this level or more detailed".
    ''' The TraceLevel setting is parsed as this integer; for example, 2 enables errors and
    ''' warnings.
    ''' </summary>
    Private Enum TraceLevel
        None
        [Error]
        Warning
        Information
        Verbose
    End Enum

    ''' <summary>
    ''' Static string constants to use as trace categories for additional filtering in files.
    ''' </summary>
    Public Class Category
        Public Shared ReadOnly [Error] As String = "Error"
        Public Shared ReadOnly Warning As String = "Warning"
        ''' <summary>
        ''' This is taken from the executing assembly's name, so info, verbose, data and console
        ''' traces are labelled with it.
        ''' </summary>
        Public Shared ReadOnly Component As String = Assembly.GetExecutingAssembly().GetName().Name
        Public Shared ReadOnly Timing As String = "Timing"
        Public Shared ReadOnly Client As String = "Client"
        Public Shared ReadOnly System As String = "System"
        Public Shared ReadOnly EMail As String = "EMail"
        Public Shared ReadOnly SMS As String = "TxtMsg"
        Public Shared ReadOnly Support As String = "Support"
        Public Shared ReadOnly Validation As String = "Validation"
    End Class

    ''' <summary>
    ''' With the Error default, error traces are written even when neither the app setting nor the
    ''' switch is configured.
    ''' </summary>
    Private Shared tracingLevel As TraceLevel = TraceLevel.[Error]
    ''' <summary>
    ''' This level is ORed with tracingLevel in the properties below, so whichever source is more
    ''' verbose wins.
    ''' </summary>
    Private Shared ReadOnly Switch1 As New TraceSwitch("TraceLevelSwitch", "Trace Data")
    ''' <summary>
    ''' A default value of "1" means this switch is enabled unless configuration turns it off.
    ''' </summary>
    Private Shared ReadOnly Switch_Performance As New BooleanSwitch("Performance_TraceLevelSwitch", "Trace Performance", "1")
    Private Shared ReadOnly DataSwitch As New TraceSwitch("ChartDataTrace", "Trace Data")
    ''' <summary>
    ''' Maps each throttle key to the time before which a repeat trace for that key is suppressed.
    ''' </summary>
    Private Shared ReadOnly TraceOnceEvents As New ConcurrentDictionary(Of String, DateTime)

    ''' <summary>
    ''' This flag is read by the error, SMS and support traces and by the formatted EmailTrace. The
    ''' one-argument EmailTrace and the warn, info and data traces never echo.
    ''' </summary>
    Public Shared ErrorsToConsole As Boolean = False

    Shared Sub New()
        Dim value As String = ConfigurationManager.AppSettings("TraceLevel")
        Dim level As Integer

        ' A missing or non-numeric setting keeps the Error default. Any integer is taken as is: 9
        ' compares above Verbose and enables every level, and 0 or a negative value leaves only
        ' the switch in effect.
        If Not String.IsNullOrEmpty(value) AndAlso Integer.TryParse(value, level) Then
            tracingLevel = level
        End If
    End Sub

    ''' <summary>
    ''' All members are shared, and the private constructor stops instances being created from
    ''' outside.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub SMSTrace(ByVal message As String)
        Diagnostics.Trace.WriteLine(message, Category.SMS)

        If ErrorsToConsole Then Console.WriteLine(message)
    End Sub

    Public Shared Sub SMSTrace(ByVal format As String, ByVal ParamArray args As Object())
        Diagnostics.Trace.WriteLine(String.Format(format, args), Category.SMS)

        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub

    Public Shared Sub SupportTrace(ByVal message As String)
        Diagnostics.Trace.WriteLine(message, Category.Support)

        If ErrorsToConsole Then Console.WriteLine(message)
    End Sub

    Public Shared Sub SupportTrace(ByVal format As String, ByVal ParamArray args As Object())
        Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Support)

        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub

    Public Shared Sub EmailTrace(ByVal message As String)
        Diagnostics.Trace.WriteLine(message, Category.EMail)
    End Sub

    Public Shared Sub EmailTrace(ByVal format As String, ByVal ParamArray args As Object())
        Diagnostics.Trace.WriteLine(String.Format(format, args), Category.EMail)

        If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
    End Sub

    ''' <summary>
    ''' Like the other TraceOnce wrappers, this ignores level gates and ErrorsToConsole. Keys are
    ''' not scoped by category, so the same key used from two wrappers shares one throttle timer.
    ''' </summary>
    Public Shared Sub EmailTraceOnce(ByVal per As Per, key As String, ByVal format As String, ByVal ParamArray args As Object())
        TraceOnce(per, key, tracing.Category.EMail, format, args)
    End Sub

    Public Shared Sub ErrorTrace(ByVal message As String)
        ' TraceError is true under the default settings, so this normally writes.
        If TraceError Then
            Diagnostics.Trace.WriteLine(message, Category.Error)

            If ErrorsToConsole Then Console.WriteLine(message)
        End If
    End Sub

    Public Shared Sub ErrorTrace(ByVal format As String, ByVal ParamArray args As Object())
        If TraceError Then
            Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Error)

            If ErrorsToConsole Then Console.WriteLine(String.Format(format, args))
        End If
    End Sub

    Public Shared Sub ErrorTraceOnce(ByVal per As Per, key As String, ByVal format As String, ByVal ParamArray args As Object())
        TraceOnce(per, key, tracing.Category.Error, format, args)
    End Sub

    ''' <summary>
    ''' Unlike ErrorTrace, warnings are never echoed to the console.
    ''' </summary>
    Public Shared Sub WarnTrace(ByVal message As String)
        If TraceWarning Then
            Diagnostics.Trace.WriteLine(message, tracing.Category.Warning)
        End If
    End Sub

    Public Shared Sub WarnTrace(ByVal format As String, ByVal ParamArray args As Object())
        If TraceWarning Then
            Diagnostics.Trace.WriteLine(String.Format(format, args), tracing.Category.Warning)
        End If
    End Sub

    Public Shared Sub WarnTraceOnce(ByVal per As Per, key As String, ByVal format As String, ByVal ParamArray args As Object())
        TraceOnce(per, key, tracing.Category.Warning, format, args)
    End Sub

    ''' <summary>
    ''' This always writes, to both the listeners and the console, regardless of level or
    ''' ErrorsToConsole.
    ''' </summary>
    Public Shared Sub ConsoleTrace(ByVal message As String)
        Diagnostics.Trace.WriteLine(message, tracing.Category.Component)
        Console.WriteLine(message)
    End Sub

    Public Shared Sub ConsoleTrace(ByVal format As String, ByVal ParamArray args As Object())
        Diagnostics.Trace.WriteLine(String.Format(format, args), tracing.Category.Component)
        Console.WriteLine(String.Format(format, args))
    End Sub

    Public Shared Sub InfoTrace(ByVal message As String)
        If TraceInfo Then
            Diagnostics.Trace.WriteLine(message, tracing.Category.Component)
        End If
    End Sub

    ''' <summary>
    ''' No TraceInfo check here; the output depends only on the throttle key.
    ''' </summary>
    Public Shared Sub InfoTraceOnce(ByVal per As Per, key As String, ByVal format As String, ByVal ParamArray args As Object())
        TraceOnce(per, key, tracing.Category.Component, format, args)
    End Sub

    Public Shared Sub InfoTrace(ByVal format As String, ByVal ParamArray args As Object())
        If TraceInfo Then
            Diagnostics.Trace.WriteLine(String.Format(format, args), tracing.Category.Component)
        End If
    End Sub

    Public Shared Sub DataTrace(ByVal message As String)
        ' Only the ChartDataTrace switch gates this; the TraceLevel setting has no effect.
        If DataSwitch.TraceInfo Then
            Diagnostics.Trace.WriteLine(message, Category.Component)
        End If
    End Sub

    Public Shared Sub DataTrace(ByVal format As String, ByVal ParamArray args As Object())
        If DataSwitch.TraceInfo Then
            Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If
    End Sub

    Public Shared Sub Trace(ByVal message As String)
        If TraceVerbose Then
            Diagnostics.Trace.WriteLine(message, Category.Component)
        End If
    End Sub

    ''' <summary>
    ''' The caller supplies the category label instead of the component name.
    ''' </summary>
    Public Shared Sub Trace(ByVal message As String, ByVal catagory As String)
        If TraceVerbose Then
            Diagnostics.Trace.WriteLine(message, catagory)
        End If
    End Sub

    Public Shared Sub Trace(ByVal format As String, ByVal ParamArray args As Object())
        If TraceVerbose Then
            Diagnostics.Trace.WriteLine(String.Format(format, args), Category.Component)
        End If
    End Sub

    Public Shared ReadOnly Property TraceError() As Boolean
        Get
            ' For example, with the switch at Warning and the setting at 1, both TraceError and
            ' TraceWarning are true, the latter because of the switch.
            Return Switch1.TraceError OrElse tracingLevel >= TraceLevel.[Error]
        End Get
    End Property

    Public Shared ReadOnly Property TraceWarning() As Boolean
        Get
            Return Switch1.TraceWarning OrElse tracingLevel >= TraceLevel.Warning
        End Get
    End Property

    Public Shared ReadOnly Property TraceInfo() As Boolean
        Get
            Return Switch1.TraceInfo OrElse tracingLevel >= TraceLevel.Information
        End Get
    End Property

    Public Shared ReadOnly Property TraceVerbose() As Boolean
        Get
            Return Switch1.TraceVerbose OrElse tracingLevel >= TraceLevel.Verbose
        End Get
    End Property

    Public Shared ReadOnly Property TracePerformance() As Boolean
        Get
            ' This is also true whenever a debugger is attached, whatever the switch says.
            Return Switch_Performance.Enabled OrElse Debugger.IsAttached
        End Get
    End Property

    ''' <summary>
    ''' The key alone decides throttling. A stored time still in the future suppresses the call;
    ''' otherwise a new time is stored and the text is written.
    ''' </summary>
    Private Shared Sub TraceOnce(ByVal per As Per, key As String, category As String, ByVal format As String, ByVal ParamArray args As Object())
        Dim nextTraceTime As DateTime = DateTime.Now

        ' TryGetValue overwrites nextTraceTime with the default when the key is absent, so its
        ' initial value is never used.
        If TraceOnceEvents.TryGetValue(key, nextTraceTime) AndAlso nextTraceTime > DateTime.Now Then
            Return
        End If

        ' For example, Per.Hour at 10:00 suppresses repeats until 11:00. Any other Per value
        ' stores MaxValue, so that key traces only once for the life of the process.
        Select Case per
            Case Messages.Per.Hour
                nextTraceTime = DateTime.Now.AddHours(1)
            Case Messages.Per.Day
                nextTraceTime = DateTime.Now.AddDays(1)
            Case Else
                nextTraceTime = DateTime.MaxValue
        End Select

        ' Both the add path and the update lambda store the same nextTraceTime, replacing any
        ' expired entry.
        TraceOnceEvents.AddOrUpdate(key, nextTraceTime, Function(k, v) nextTraceTime)

        Diagnostics.Trace.WriteLine(String.Format(format, args), category)
    End Sub
End Class
