''' <summary>
''' String constants naming trace categories shared across the project.
''' </summary>
Friend Module modTrace
    Friend Const gcsCatagory As String = "T4RTDServer"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsTimingCatagory As String = "Timing"

End Module
