' Market session states as numeric bytes 1 to 4, not ASCII letters.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxMarketState As Byte
    PreOpening = 1
    Extended1TradingSession = 2
    RegularTradingSession = 3
    Extended2TradingSession = 4
End Enum
End Namespace
