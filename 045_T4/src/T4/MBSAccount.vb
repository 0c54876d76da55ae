' Marked Obsolete with the error flag set, so any reference fails to compile.
Namespace T4
    <System.Obsolete("This value no longer used", True)>
    Public Enum MBSAccount
        None
        View
        Trade
    End Enum

End Namespace
