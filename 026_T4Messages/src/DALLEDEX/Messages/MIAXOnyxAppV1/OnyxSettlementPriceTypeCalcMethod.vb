' Settlement calculation method as ASCII byte 'A' (65) or 'T' (84).
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxSettlementPriceTypeCalcMethod As Byte
    Actual = AscW("A")
    Theoretical = AscW("T")
End Enum
End Namespace
