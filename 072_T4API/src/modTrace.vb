' Holds names shared across the assembly: trace categories, registry key paths for the common,
' live, sim, test and mirror settings, and one trace switch.
Option Explicit On
Option Strict On

Module modTrace
    Friend Const gcsCatagory As String = "T4API"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"
    Friend Const gcsTimingCatagory As String = "Timing"

    ''' <summary>
    ''' These paths are fields, not constants, so they can be changed at run time.
    ''' </summary>
    Friend gcsRegCommonKeyPath As String = "Software\WELVANIX\Common"
    Friend gcsRegLiveKeyPath As String = "Software\WELVANIX\T4"
    Friend gcsRegSimKeyPath As String = "Software\WELVANIX\T4Sim"
    Friend gcsRegTestKeyPath As String = "Software\WELVANIX\T4Test"
    Friend gcsRegMirrorKeyPath As String = "Software\WELVANIX\T4Mirror"

    ''' <summary>
    ''' Application configuration can set this switch's level by the name TraceLevelSwitch.
    ''' </summary>
    Friend goSwitchTrace As New TraceSwitch("TraceLevelSwitch", "Trace data")
End Module
