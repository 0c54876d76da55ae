' System status byte whose test session codes are digit characters, so StartOfTestSession is 49,
' not 1.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxSystemStatus As Byte
    StartOfSystemHours = AscW("S")
    EndOfSystemHours = AscW("C")
    StartOfTestSession = AscW("1")
    EndOfTestSession = AscW("2")
    Undefined = AscW("U")
End Enum
End Namespace
