' Sets up tracing once from the assembly's configuration file and filters messages by a level read
' from that file. The shared Instance is built when the class is first used. Its constructor
' parses the config XML directly, registers a T4TraceListener for the matching listener entry and
' stores the TraceLevelSwitch value in the shared meTraceLevel. Each trace method reads Instance
' before writing so that this setup has run. It then writes a formatted line under a category only
' if meTraceLevel is at least the message's level.
Option Strict On
Imports System.Configuration
Imports System.Reflection
Imports System.Security
Imports System.Xml


Friend Class Tracing
#Region "Singelton Implmentation"
    Friend Shared ReadOnly Instance As New Tracing

    Private Sub New()
        ' CodeBase is this assembly's own location, so the file read is that assembly's .config,
        ' which may differ from the host process's configuration.
        Dim configFile As String = ConfigurationManager.OpenExeConfiguration(New Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath).FilePath
        Dim exeConfig As New XmlDocument
        exeConfig.Load(configFile)
        ' Only add elements under trace/listeners are considered; an attribute missing from an
        ' entry leaves its variable as an empty string.
        Dim trListeners As XmlNodeList = exeConfig.SelectNodes("descendant-or-self::system.diagnostics/trace/listeners/add")
        Dim tracerNode As XmlNodeList
        For Each listener As XmlNode In trListeners
            Dim lstName As String = "", lstType As String = "", lstInitData As String = ""
            For Each atrib As XmlAttribute In listener.Attributes
                Select Case atrib.Name
                    Case "name"
                        lstName = atrib.Value
                    Case "type"
                        lstType = atrib.Value
                    Case "initializeData"
                        lstInitData = atrib.Value
                End Select
            Next
            ' An entry is used only if both its name and its type string match exactly; its
            ' initializeData value is passed to the listener's constructor.
            If lstName = "RTDServerTrace" AndAlso lstType = "T4.TraceListener.T4TraceListener, T4TraceListener.47" Then
                Trace.Listeners.Add(New T4.TraceListener.T4TraceListener(lstInitData))
            End If
        Next
        tracerNode = exeConfig.SelectNodes("descendant-or-self::system.diagnostics/switches/add")
        For Each tracer As XmlNode In tracerNode
            Dim switchName As String = "", switchvalue As String = ""
            For Each atrib As XmlAttribute In tracer.Attributes
                Select Case atrib.Name
                    Case "name"
                        switchName = atrib.Value
                    Case "value"
                        switchvalue = CStr(atrib.Value)
                End Select
            Next
            If switchName = "TraceLevelSwitch" Then
                ' A value that does not parse falls back to Info, while a numeric string such as
                ' "2" parses to Warning. If several entries use this name, the last one wins.
                If Not [Enum].TryParse(switchvalue, meTraceLevel) Then
                    meTraceLevel = TraceLevel.Info
                End If
            End If
        Next
    End Sub
#End Region
    ''' <summary>
    ''' Stays at its default, TraceLevel.Off, when no TraceLevelSwitch entry exists, and then every
    ''' trace method writes nothing.
    ''' </summary>
    Private Shared meTraceLevel As TraceLevel
    Public Shared ReadOnly Property HasInstance() As Boolean
        Get
            Dim lbRet As Boolean
            If Not Instance Is Nothing Then
                lbRet = True
            Else
                lbRet = False
            End If
            Return lbRet
        End Get
    End Property
    Public Shared Sub CustomTrace(ByVal tracelevel As System.Diagnostics.TraceLevel,
                                  ByVal customcatagory As String,
                                  ByVal message As String,
                                  ByVal ParamArray args() As String)
        If Instance Is Nothing Then
        End If
        ' TraceLevel values rise from Off (0) to Verbose (4). With meTraceLevel at Warning (2),
        ' Error and Warning calls pass, but Info and Verbose calls are dropped.
        If meTraceLevel >= tracelevel Then
            ' A blank or whitespace category falls back to the level's name, such as "Info".
            If Not String.IsNullOrWhiteSpace(customcatagory) Then
                Trace.WriteLine(String.Format(message, args), customcatagory)
            Else
                Trace.WriteLine(String.Format(message, args), tracelevel.ToString)
            End If
        End If
    End Sub
    Public Shared Sub ErrorTrace(ByVal message As String,
                                 ByVal ParamArray args() As String)
        If Instance Is Nothing Then
        End If
        ' Passes whenever tracing is not Off.
        If meTraceLevel >= TraceLevel.Error Then
            Trace.WriteLine(String.Format(message, args), TraceLevel.Error.ToString)
        End If
    End Sub
    Public Shared Sub WarningTrace(ByVal message As String,
                                   ByVal ParamArray args() As String)
        If Instance Is Nothing Then
        End If
        If meTraceLevel >= TraceLevel.Warning Then
            Trace.WriteLine(String.Format(message, args), TraceLevel.Warning.ToString)
        End If
    End Sub
    Public Shared Sub InfoTrace(ByVal message As String,
                                ByVal ParamArray args() As String)
        If Instance Is Nothing Then
        End If
        If meTraceLevel >= TraceLevel.Info Then
            Trace.WriteLine(String.Format(message, args), TraceLevel.Info.ToString)
        End If
    End Sub
    Public Shared Sub VerboseTrace(ByVal message As String,
                                   ByVal ParamArray args() As String)
        If Instance Is Nothing Then
        End If
        If meTraceLevel >= TraceLevel.Verbose Then
            Trace.WriteLine(String.Format(message, args), TraceLevel.Verbose.ToString)
        End If
    End Sub
End Class
