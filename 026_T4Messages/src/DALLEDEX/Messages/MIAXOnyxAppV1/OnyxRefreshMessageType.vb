' Refresh message kinds as ASCII bytes 'I', 'T', 'S' and 'O', one per refreshed data category.
Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
Public Enum OnyxRefreshMessageType As Byte
    InstrumentDefinition = AscW("I")
    InstrumentTradingStatus = AscW("T")
    SystemState = AscW("S")
    OrderBook = AscW("O")
End Enum
End Namespace
