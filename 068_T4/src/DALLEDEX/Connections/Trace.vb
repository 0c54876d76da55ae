' Defines the trace category names and the shared TraceSwitch used by the connection code.
Imports System.Net.Sockets
Namespace T4.Connections
Module modTrace
    ''' <summary>
    ''' Catagory for regular messages
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const gcsCatagory As String = "T4Connection"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"
    Friend Const gcsTimingCatagory As String = "Timing"
    Friend Const gcsEMailCatagory As String = "EMail"
    ''' <summary>
    ''' Its level, read from configuration under TraceLevelSwitch, decides whether the TraceInfo and
    ''' TraceVerbose output in these files is written.
    ''' </summary>
    Friend goSwitchTrace As New TraceSwitch("TraceLevelSwitch", "Trace data")

End Module
Friend Enum Per
    Hour = 0
    Day = 1
    Ever = 2
End Enum
End Namespace
