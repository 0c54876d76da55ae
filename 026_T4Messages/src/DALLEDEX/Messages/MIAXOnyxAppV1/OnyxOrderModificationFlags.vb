' Flags byte enum, so PositionLost (bit value 1) can combine bitwise with other bits.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
<Flags()>
Public Enum OnyxOrderModificationFlags As Byte
    PositionLost = 1
End Enum
End Namespace
