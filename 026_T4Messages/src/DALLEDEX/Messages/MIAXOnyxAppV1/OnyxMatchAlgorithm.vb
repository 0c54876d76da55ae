' Match algorithm byte enum whose single member is ASCII 'P', value 80.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxMatchAlgorithm As Byte
    ''' <summary>
    ''' Price
    ''' </summary>
    Price = AscW("P")
End Enum
End Namespace
