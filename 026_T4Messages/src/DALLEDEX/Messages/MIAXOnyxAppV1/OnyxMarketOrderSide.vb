' Order side as a byte holding ASCII 'B' (66) or 'S' (83).
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxMarketOrderSide As Byte
    Buy = AscW("B")
    Sell = AscW("S")
End Enum
End Namespace
