''' <summary>
''' Holds the trace category names and two configuration switches shared within the assembly:
''' TraceLevelSwitch sets a trace level and TraceMessageSwitch is an on/off flag.
''' </summary>
Module modTrace

   Friend Const gcsCatagory As String = "T4Message"
   Friend Const gcsWarningCatagory As String = "Warning"
   Friend Const gcsErrorCatagory As String = "Error"
   Friend Const gcsTimingCatagory As String = "Timing"
   Friend Const gcsEMailCatagory As String = "EMail"

   Friend goSwitchTrace As New System.Diagnostics.TraceSwitch("TraceLevelSwitch", "Trace data")
   Friend goSwitchMsgTrace As New System.Diagnostics.BooleanSwitch("TraceMessageSwitch", "Trace message")

End Module
