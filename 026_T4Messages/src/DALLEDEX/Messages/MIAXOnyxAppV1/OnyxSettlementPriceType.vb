' Settlement price kind as ASCII byte 'D' (68) or 'F' (70).
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxSettlementPriceType As Byte
    Daily = AscW("D")
    Final = AscW("F")
End Enum
End Namespace
