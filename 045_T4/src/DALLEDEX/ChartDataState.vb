' Holds the mutable running state for one market: its definition, the last trade, the current bar,
' pending TPO values, top of book, mode and settlement figures, and the previous-bar values used
' by the optimal binary format. Every field except MarketID is public and writable, so callers
' update the state directly as records are processed. MarketID is fixed once at construction.
' IMarketConversion is built lazily from the definition fields the first time it is read, and that
' cached object is what later reads return.
Namespace T4
	Public Class ChartDataState
#Region "State Variables"
#Region "Market Defn"
        Public ReadOnly MarketID As String
        ''' <summary>
        ''' Cached conversion; stays Nothing until the property getter builds it or a caller assigns
        ''' one.
        ''' </summary>
        Private moIMarketConversion As Price.IMarketConversion = Nothing

        Public MarketDefined As Boolean = False
        Public MinPriceIncrement As Price = New Price(1D) ' avoid zero to avoid divide by zero errors
		Public Decimals As Integer = 1
        Public PriceCode As String = ""
        Public TickValue As Decimal = 1
        Public VTT As String = ""
        Public MinCabPrice As New Price?
#End Region

#Region "Time and Sales"
        Public LastTTV As Integer = 0
        Public LastTimeTicks As Long = 0
        Public LastTradePrice As Price = Price.Zero
        Public LastPriceIncrements As Decimal
        Public LastTicks As Integer = 0
        Public TradeVolume As Integer = 0
        Public AtBidOrOffer As BidOffer = BidOffer.Undefined
        ''' <summary>
        ''' Starts as Nothing, so code that uses it has to allocate the array first.
        ''' </summary>
        Public OrderVolumes As Integer()
        Public DueToSpread As Boolean = False
#End Region

#Region "Bars"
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
#End Region

#Region "TPO"
        ''' <summary>
        ''' Starts as Nothing; callers have to create the dictionary before adding TPO values to it.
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

#End Region

#Region "Bid Offer Data"
        Public BidPrice As Price = Price.Zero
        Public BidRealVolume As Integer = 0
        Public BidImpliedVolume As Integer = 0
        Public OfferPrice As Price = Price.Zero
        Public OfferRealVolume As Integer = 0
        Public OfferImpliedVolume As Integer = 0

#End Region

#Region "Other"
        Public Mode As MarketMode = MarketMode.Undefined
        Public SettlementPrice As Price = Price.Zero
        Public SettlementHeldPrice As Price = Price.Zero
        Public ClearedVolume As Integer = 0
        Public OpenInterest As Integer = 0
        Public VWAPrice As Price = Price.Zero
        Public RFQBuySell As BuySell = BuySell.Undefined
        Public RFQVolume As Integer = 0

#End Region

#Region "Optimal Binary"
        ''' <summary>
        ''' When creating an optimal bar, the optimal reader still thinks last is the
        ''' the last bar's high price. That way if the same price level is traded within the
        ''' additional bar updates it appears in the delta from the last bar
        ''' </summary>
        ''' <remarks></remarks>
        Public LastBarStartTime As Long = 0
        Public LastBarLowPriceIncrements As Decimal
        Public LastBarLowTicks As Integer = 0
        Public LastTPOStartTime As Long = 0
        Public LastTPOBaseIncrements As Decimal = Price.Zero
        Public LastTPOBaseTicks As Integer = 0
        Public LastBidPriceIncrements As Decimal
        Public LastBidTicks As Integer = 0

#End Region
#End Region

#Region "New"
        Public Sub New(ByVal psMarketID As String)
            MarketID = psMarketID
        End Sub
#End Region

        Public Property IMarketConversion() As Price.IMarketConversion
            Get
                ' Built once from the definition fields as they stand at the first read. Later
                ' changes to MinPriceIncrement, Decimals or the other fields do not reach it
                ' unless a new object, or Nothing to force a rebuild, is assigned through the
                ' setter.
                If moIMarketConversion Is Nothing Then
                    moIMarketConversion = New Price.Market(MarketID, PriceCode, MinPriceIncrement, Decimals, TickValue, VTT, MinCabPrice)
                End If
                Return moIMarketConversion
            End Get
            Set(ByVal Value As Price.IMarketConversion)
                moIMarketConversion = Value
            End Set
        End Property

        <Obsolete("Numerator should no longer be used as it cannot handle large prices.")> _
        Public ReadOnly Property Numerator() As Integer
            Get
                ' Computed on each read from MinPriceIncrement and Decimals rather than stored, so
                ' it follows any change to either field.
                Return Price.MinPriceIncrementToNumerator(MinPriceIncrement, Decimals)
            End Get
        End Property
    End Class
End Namespace
