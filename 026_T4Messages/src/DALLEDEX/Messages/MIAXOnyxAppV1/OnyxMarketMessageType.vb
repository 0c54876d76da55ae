Imports T4.Messages
Namespace Global.T4.Messages.MIAXOnyxAppV1
''' <summary>
''' Type codes are plain numbers, not letter codes: 1 through 16, then 255 for EndOfMessages.
''' Casting any other byte into this enum raises no error, so Enum.IsDefined is the way to catch an
''' unknown type before dispatching on it.
''' </summary>
Public Enum OnyxMarketMessageType As Byte
    ''' <summary>
    ''' Simple Instrument Definition Message
    ''' Bi-directional and Uni-directional
    ''' </summary>
    SimpleInstrumentDefinition = 1

    ''' <summary>
    ''' ComplexInstrumentDefinition Message
    ''' Bi-directional and Uni-directional
    ''' </summary>
    ComplexInstrumentDefinition = 2

    ''' <summary>
    ''' SystemState Message
    ''' Uni-directional
    ''' </summary>
    SystemState = 3

    ''' <summary>
    ''' InstrumentTradingStatusNotification Message
    ''' Uni-directional
    ''' </summary>
    InstrumentTradingStatusNotification = 4

    ''' <summary>
    ''' AnticipatedOpeningPrice Message
    ''' Uni-directional
    ''' </summary>
    AnticipatedOpeningPrice = 5

    ''' <summary>
    ''' SettlementPriceUpdate Message
    ''' Uni-directional
    ''' </summary>
    SettlementPriceUpdate = 6

    ''' <summary>
    ''' 7 and 8 sit between SettlementPriceUpdate and InstrumentClearMessage, so the numbers run 1
    ''' to 16 with no gaps.
    ''' </summary>
    OpenInterestUpdate = 7
    TotalVolumeUpdate = 8

    ''' <summary>
    ''' InstrumentClear Message
    ''' Bi-directional
    ''' </summary>
    InstrumentClearMessage = 9

    ''' <summary>
    ''' AddOrder Message
    ''' Bi-directional or uni-directional, depending on method of request
    ''' </summary>
    AddOrderMessage = 10

    ''' <summary>
    ''' ModifyOrder Message
    ''' Bi-directional or uni-directional, depending on method of request
    ''' </summary>
    ModifyOrderMessage = 11

    ''' <summary>
    ''' DeleteOrder Message
    ''' Bi-directional or uni-directional, depending on method of request
    ''' </summary>
    DeleteOrderMessage = 12

    ''' <summary>
    ''' OrderExecution Message
    ''' Uni-directional
    ''' </summary>
    OrderExecutionMessage = 13

    ''' <summary>
    ''' TradeCancel Message
    ''' Uni-directional
    ''' </summary>
    TradeCancelMessage = 14

    ''' <summary>
    ''' Top-of-Market Message 
    ''' Uni-directional
    ''' </summary>
    TopOfMarketMessage = 15

    ''' <summary>
    ''' LastSale Message 
    ''' Uni-directional
    ''' </summary>
    LastSaleMessage = 16

    ''' <summary>
    ''' EndOfMessage
    ''' </summary>
    EndOfMessages = 255
End Enum
End Namespace
