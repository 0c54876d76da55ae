' Trading status as plain numeric bytes 1 to 6, not ASCII codes.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxTradingStatus As Byte
    PreOpen = 1
    OpeningFreeze = 2
    Trading = 3
    Halt = 4
    OperationalHalt = 5
    Closed = 6
End Enum
End Namespace
