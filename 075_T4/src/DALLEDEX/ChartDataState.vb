' A mutable per-market record filled while chart data is decoded: the market definition, the
' latest trade, bar, TPO, quote, settlement and RFQ values, and the previous values kept as delta
' bases. The price conversion object is built lazily from the definition fields on its first read
' and then cached. The definition fields should therefore be set before that first read, because
' later changes to them are not seen until the property is assigned again.
Namespace T4

    ''' <summary>
    ''' Stores the current state whilst reading from a chart data file.
    ''' </summary>
    Public Class ChartDataState

        Public Sub New(ByVal psMarketID As String)
            MarketID = psMarketID
        End Sub

        Public ReadOnly MarketID As String
        ''' <summary>
        ''' Builds a Price.Market from MarketID, PriceCode, MinPriceIncrement, Decimals, TickValue,
        ''' VTT and MinCabPrice only when no conversion is cached yet.
        ''' </summary>
        Public Property IMarketConversion() As Price.IMarketConversion
            Get
                If moIMarketConversion Is Nothing Then
                    moIMarketConversion = New Price.Market(
                        MarketID,
                        PriceCode,
                        MinPriceIncrement,
                        Decimals,
                        TickValue,
                        VTT,
                        MinCabPrice)
                End If
                Return moIMarketConversion
            End Get
            Set(ByVal value As Price.IMarketConversion)
                ' Assigning Nothing clears the cache, so the next Get rebuilds the conversion from
                ' the current definition fields.
                moIMarketConversion = value
            End Set
        End Property
        Private moIMarketConversion As Price.IMarketConversion = Nothing

        Public MarketDefined As Boolean = False
        ''' <summary>
        ''' The defaults of an increment of 1, 1 decimal and a tick value of 1 stay in place until a
        ''' market definition is read, and MarketDefined stays False until then.
        ''' </summary>
        Public MinPriceIncrement As Price = New Price(1)
        Public Decimals As Integer = 1
        Public PriceCode As String = ""
        Public TickValue As Decimal = 1
        Public VTT As String = ""
        Public MinCabPrice As Price? = Nothing
        Public LastTTV As Integer = 0
        Public LastTimeTicks As Long = 0
        Public LastTradePrice As Price = Price.Zero
        ''' <summary>
        ''' Assigning Nothing to a Decimal in VB gives 0D, so this starts at zero like the other
        ''' counters.
        ''' </summary>
        Public LastPriceIncrements As Decimal = Nothing
        Public LastTicks As Integer = 0
        Public TradeVolume As Integer = 0
        Public AtBidOrOffer As BidOffer = BidOffer.Undefined
        ''' <summary>
        ''' No initializer is given, so this field is Nothing until code assigns an array.
        ''' </summary>
        Public OrderVolumes As Integer()
        Public DueToSpread As Boolean = False
        Public BarStartTime As Long = 0
        Public BarCloseTime As Long = 0
        Public BarOpenPrice As Price = Price.Zero
        Public BarHighPrice As Price = Price.Zero
        Public BarLowPrice As Price = Price.Zero
        Public BarClosePrice As Price = Price.Zero
        Public BarVolume As Integer = 0
        Public BarBidVolume As Integer = 0
        Public BarOfferVolume As Integer = 0
        Public BarTrades As Integer = 0
        Public BarTradesAtBid As Integer = 0
        Public BarTradesAtOffer As Integer = 0
        ''' <summary>
        ''' Also has no initializer, so it is Nothing until a dictionary is assigned, and callers
        ''' must create it before they add entries.
        ''' </summary>
        Public PendingTPOs As Dictionary(Of Price, ChartFormat.TPOValue)
        Public TPOStartTime As Long = 0
        Public TPOOpenPrice As Price = Price.Zero
        Public TPOClosePrice As Price = Price.Zero
        Public TPOBasePrice As Price = Price.Zero
        Public TPOPricePrice As Price = Price.Zero
        Public TPOVolume As Integer = 0
        Public TPOVolumeAtBid As Integer = 0
        Public TPOVolumeAtOffer As Integer = 0
        Public TPOIsOpening As Boolean = False
        Public TPOIsClosing As Boolean = False
        Public BidPrice As Price = Price.Zero
        Public BidRealVolume As Integer = 0
        Public BidImpliedVolume As Integer = 0
        Public OfferPrice As Price = Price.Zero
        Public OfferRealVolume As Integer = 0
        Public OfferImpliedVolume As Integer = 0
        Public Mode As MarketMode = MarketMode.Undefined
        Public SettlementPrice As Price = Price.Zero
        Public SettlementHeldPrice As Price = Price.Zero
        ''' <summary>
        ''' Cleared volume
        ''' </summary>
        Public ClearedVolume As Integer = 0
        Public OpenInterest As Integer = 0
        Public VWAPrice As Price = Price.Zero
        Public RFQBuySell As BuySell = BuySell.Undefined
        Public RFQVolume As Integer = 0

#Region " Last time deltas "

        ''' <summary>
        ''' These fields are kept apart from the current bar, TPO and bid fields above and hold the
        ''' previous start time and low, base and bid prices, both in increments and in ticks.
        ''' </summary>
        Public LastBarStartTime As Long = 0
        Public LastBarLowPriceIncrements As Decimal = Nothing
        Public LastBarLowTicks As Integer = 0

        Public LastTPOStartTime As Long = 0
        Public LastTPOBaseIncrements As Decimal = Price.Zero
        Public LastTPOBaseTicks As Integer = 0

        Public LastBidPriceIncrements As Decimal = Nothing
        Public LastBidTicks As Integer = 0

#End Region

#Region " Deprecated "

        <Obsolete("Numerator should no longer be used as it cannot handle large prices.", False)>
        Public ReadOnly Property Numerator As Integer
            Get
                ' The value is worked out again from MinPriceIncrement and Decimals on each read.
                ' The False argument to Obsolete means any use gives a compiler warning, not an
                ' error.
                Return Price.MinPriceIncrementToNumerator(MinPriceIncrement, Decimals)
            End Get
        End Property

#End Region

    End Class
End Namespace
