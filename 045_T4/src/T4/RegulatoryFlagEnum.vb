' MIDMode lists modes grouped by the venue prefix in each name, numbered 0 to 11. StopType's
' values, from None at -1 to MarketOrderOnClose at 4, do not match ActivationType, where
' AtOrAboveTicks is 14, so the two cannot be converted into each other by value.
Namespace T4
    Public Enum MIDMode
        None
        'EUREX
        EurexCOBO
        EurexCOMO
        EurexUCM
        'ICE
        IceExchangeLinked
        IceCMCOBO
        IcePrimaryDelivery
        'CME
        CMEPriorSettlementPrice
        CMENetLiquidationValueInUSD
        CMENetLiquidationValueInLocal
        CMEDeltaEquivalentValueInUSD
        CMEDeltaEquivalentValueInLocal
    End Enum

    ''' <summary>
    ''' Without the error flag, this Obsolete attribute makes uses compile with a warning only.
    ''' </summary>
    <Obsolete("This is included in ActivationType already")>
    Public Enum StopType
        None = -1
        'Watch Trade Price
        AtOrAbove
        AtOrBelow
        TriggeredTradeAtOrAbove
        TriggeredTradeAtOrBelow

        MarketOrderOnClose
    End Enum
End Namespace
