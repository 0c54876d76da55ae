' Refresh exchange markers whose codes are case-sensitive: 'R' is 82, 'r' is 114.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxRequestResponseType As Byte
    RefreshRequest = AscW("R")
    RefreshResponse = AscW("r")
    EndOfRefresh = AscW("E")
End Enum
End Namespace
