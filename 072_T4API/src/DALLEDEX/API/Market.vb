' Represents one market: it holds the market's details message and the latest depth, trade,
' settlement, high/low and price-limit snapshots, and raises an event each time one of these
' changes. The owning MarketData feeds incoming messages through the Friend Process methods. Each
' Process method replaces the cached object, refreshes the cached trade, settlement, best bid and
' best offer values, and only then raises the event, so handlers read state that is already
' updated. DepthSubscribe controls the feed: it lets MarketCheckSubscription handlers adjust the
' request, keeps MarketData's subscribed-market count in step, and sends a MsgMarketDepthSubscribe
' through the Host. Price conversions go through a nested IMarketConversionImp built over the
' details message.
Option Strict On
Option Explicit On

Imports T4.API
Imports System.Threading

Imports T4.Messages

Namespace Global.T4.API
''' <summary>Represents a market.</summary>
Public Class Market

#Region "- Events -"
    ''' <summary>Fired when the market details are updated.</summary>
    Public Event MarketDetails(ByVal e As MarketDetailsEventArgs)
    ''' <summary>
    ''' Every Raise helper wraps RaiseEvent in Try/Catch, so an exception thrown by a handler is
    ''' written to the trace and never reaches the message-processing code that called the helper. A
    ''' throwing handler still stops any handlers attached after it, because RaiseEvent calls them
    ''' in order.
    ''' </summary>
    Private Sub RaiseMarketDetails()
        Try
            RaiseEvent MarketDetails(New MarketDetailsEventArgs(Me))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDetails Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>Fired when the market depth is updated.</summary>
    Public Event MarketDepthUpdate(ByVal e As MarketDepthUpdateEventArgs)
    ''' <summary>
    ''' The depth and the indicative open are passed in rather than read from the fields, so
    ''' handlers get exactly the objects that were cached when the event was raised.
    ''' </summary>
    Private Sub RaiseMarketDepthUpdate(ByVal poDepth As MarketDepth, ByVal poIndicativeOpen As MarketIndicativeOpen)
        Try
            RaiseEvent MarketDepthUpdate(New MarketDepthUpdateEventArgs(Me, poDepth, poIndicativeOpen))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDepthUpdate Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>Fired when a new trade is reported.</summary>
    Public Event MarketTrade(ByVal e As MarketTradeEventArgs)

    Private Sub RaiseMarketTrade(ByVal poTrade As MarketTrade)
        Try
            RaiseEvent MarketTrade(New MarketTradeEventArgs(Me, poTrade))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDepthTrade Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    
    ''' <summary>Fired when market settlement data is updated.</summary>
    Public Event MarketSettlement(ByVal e As MarketSettlementEventArgs)

    Private Sub RaiseMarketSettlement(ByVal poSettlement As MarketSettlement)
        Try
            RaiseEvent MarketSettlement(New MarketSettlementEventArgs(Me, poSettlement))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketSettlement Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>Fired when market high low data is updated.</summary>
    Public Event MarketHighLow(ByVal e As MarketHighLowEventArgs)

    Private Sub RaiseMarketHighLow(ByVal poHighLow As MarketHighLow)
        Try
            RaiseEvent MarketHighLow(New MarketHighLowEventArgs(Me, poHighLow))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketHighLow Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>Fired when market price limit data is updated.</summary>
    Public Event MarketPriceLimits(ByVal e As MarketPriceLimitsEventArgs)

    Private Sub RaiseMarketPriceLimits(ByVal poPriceLimits As MarketPriceLimits)
        Try
            RaiseEvent MarketPriceLimits(New MarketPriceLimitsEventArgs(Me, poPriceLimits))
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketPriceLimits Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Raised before a depth subscription changes, so handlers can rewrite the requested buffer and
    ''' levels on the event args. DepthSubscribe reads the args back after the event returns.
    ''' </summary>
    Public Event MarketCheckSubscription(ByVal e As MarketCheckSubscriptionEventArgs)

    ''' <summary>
    ''' The caller builds the args and keeps them, because any changes a handler makes must be
    ''' visible once this returns.
    ''' </summary>
    Private Sub RaiseMarketCheckSubscription(ByVal e As MarketCheckSubscriptionEventArgs)
        Try
            RaiseEvent MarketCheckSubscription(e)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketCheckSubscription Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
#End Region

    ' -------------------------------------------------------------------------------------------

    ''' <summary>Begins an asynchronous request for chart data.</summary>
    ''' <param name="pdtStartDate">A specific date from which to start collecting data.</param>
    ''' <param name="pdtEndDate">A specific date from which to end collecting data.</param>
    ''' <param name="penDataType">Defines the type of data to be recovered.</param>
    ''' <param name="poCallback">An IChartDataRequest.ChartDataCompleteEventHandler which will be called when the request has completed.</param>
    ''' <returns>Returns an IChartDataRequest.</returns>
    Public Function BeginRequestChartData(ByVal pdtStartDate As DateTime, ByVal pdtEndDate As DateTime, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        ' The request object is fully built here, before any work is queued, so the caller gets a
        ' usable handle at once.
        Dim loChartDataRequest As New ChartDataBatchRequest(Me,
                                                            penDataType,
                                                            pdtStartDate,
                                                            pdtEndDate,
                                                            poCallback)
        ' ProcessRequest runs on a thread-pool thread, so this method returns before any data has
        ' been collected, and the completion callback is the only sign that the request has
        ' finished.
        ThreadPool.QueueUserWorkItem(AddressOf loChartDataRequest.ProcessRequest, Nothing)
        Return loChartDataRequest
    End Function

    ''' <summary>Begins an asynchronous request for chart data.</summary>
    ''' <param name="pdtStartDate">A specific date from which to start collecting data.</param>
    ''' <param name="pdtEndDate">A specific date from which to end collecting data.</param>
    ''' <param name="pdtStartTime">A specific start time from which to further restrict collection of data.</param>
    ''' <param name="pdtEndTime">A specific end time from which to further restrict collection of data.</param>
    ''' <param name="penDataType">Defines the type of data to be recovered.</param>
    ''' <param name="poCallback">An IChartDataRequest.ChartDataCompleteEventHandler which will be called when the request has completed.</param>
    ''' <returns>Returns an IChartDataRequest.</returns>
    Public Function BeginRequestChartData(ByVal pdtStartDate As DateTime, ByVal pdtEndDate As DateTime, ByVal pdtStartTime As DateTime, ByVal pdtEndTime As DateTime, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        ' Same as the date-only overload, but the start and end times further narrow the data the
        ' batch request collects.
        Dim loChartDataRequest As New ChartDataBatchRequest(Me,
                                                            penDataType,
                                                            pdtStartDate,
                                                            pdtEndDate,
                                                            pdtStartTime,
                                                            pdtEndTime,
                                                            poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf loChartDataRequest.ProcessRequest, Nothing)
        Return loChartDataRequest
    End Function
    
    ' -------------------------------------------------------------------------------------------

#Region "- Construction -"
    ''' <summary>
    ''' Field initialisers run before this body, so moDetails already holds an empty
    ''' MsgMarketDetails when its MarketID is set. All other details stay blank until ProcessDetails
    ''' runs.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, ByVal psMarketID As String)
        moData = poData
        moDetails.MarketID = psMarketID
        ' Construct interface into MsgMarketDetails for use by Price struct
        IMarketConversion = New IMarketConversionImp(moDetails)
        ' These first legs come from the blank details message. ProcessDetails rebuilds the list
        ' from each new message.
        moLegs = New LegList(moDetails.Legs, moData)
    End Sub
#End Region

#Region "- Properties -"
    Private moData As MarketData
    ''' <summary>
    ''' Replaced by every ProcessDetails call. Almost every public property reads straight from it,
    ''' so those properties show blank values until the first details message arrives.
    ''' </summary>
    Private moDetails As New MsgMarketDetails
    Private moStrikeDetails As MarketStrikeDetails
    Private moContract As Contract
    ''' <summary>
    ''' Off means not subscribed. Several Process methods test this field and ignore depth, trade,
    ''' volume and history messages while it is Off.
    ''' </summary>
    Private menDepthBuffer As DepthBuffer = DepthBuffer.Off
    Private menDepthLevels As DepthLevels = DepthLevels.One
    ''' <summary>
    ''' The trade, settlement, bid and offer values are cached results worked out by the
    ''' Update*Value methods. GetBidPrice, GetOfferPrice and TradePrice read these fields and never
    ''' look at the depth objects themselves.
    ''' </summary>
    Private moTradeValue As Price? = Nothing
    Private moSettlementValue As Price? = Nothing
    Private moBidValue As Price? = Nothing
    Private moOfferValue As Price? = Nothing
    ''' <summary>
    ''' Becomes True once a dedicated depth-trade message arrives and is reset by each
    ''' SubscribeToDepth call. While it is True, ProcessDepth stops deriving trades from depth
    ''' messages.
    ''' </summary>
    Private mbGettingTradeFeed As Boolean = False
    ''' <summary>
    ''' Lazy cache for the Underlying property. ProcessDetails clears it so a changed underlying ID
    ''' is looked up again.
    ''' </summary>
    Private moUnderlying As Market = Nothing
    Private moLegs As LegList
    Private moHighLow As New MarketHighLow(New MsgMarketHighLowD())
    ''' <summary>
    ''' The last accepted high/low message. ProcessHighLow compares incoming trade dates with this
    ''' one to decide whether to accept them.
    ''' </summary>
    Private moHighLowMessage As New MsgMarketHighLowD()
    Private moPriceLimits As New MarketPriceLimits(New MsgMarketPriceLimitsD())

    ' Public properties
    Public ReadOnly TradeVolume As New MarketTradeVolume(True)
    ''' <summary>
    ''' The volume profile and trade history are fed by every accepted trade. They are cleared only
    ''' when depth is switched Off.
    ''' </summary>
    Public ReadOnly TradeHistory As New MarketTradeHistory
#End Region

#Region "- Cached Data -"
    ''' <summary>
    ''' Cached snapshots start as empty objects, not Nothing, so the Get methods and the
    ''' Update*Value methods can read them before any message has arrived.
    ''' </summary>
    Private moSettlement As New MarketSettlement(New MsgMarketSettlementD())
    Private moDepth As New MarketDepth
    Private moIndicativeOpen As New MarketIndicativeOpen
    Private moTrade As New MarketTrade
#End Region

#Region "- Public Properties -"
    ''' <summary>Recovers the latest DepthBuffer status.</summary>
    Public ReadOnly Property DepthBuffer As DepthBuffer
        Get
            Return menDepthBuffer
        End Get
    End Property

    ''' <summary>Recovers the latest DepthLevels status.</summary>
    Public ReadOnly Property DepthLevels As DepthLevels
        Get
            Return menDepthLevels
        End Get
    End Property

    ''' <summary>The ID for the market.</summary>
    Public ReadOnly Property MarketID As String
        Get
            Return moDetails.MarketID
        End Get
    End Property

    ''' <summary>The external market reference code.</summary>
    Public ReadOnly Property MarketRef As String
        Get
            Return moDetails.MarketRef
        End Get
    End Property

    ''' <summary>The full market description.</summary>
    Public ReadOnly Property Description As String
        Get
            Return moDetails.Description
        End Get
    End Property

    ''' <summary>The ID of the exchange the market belongs to.</summary>
    Public ReadOnly Property ExchangeID As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    ''' <summary>Code used to identify the contract.</summary>
    Public ReadOnly Property ContractID As String
        Get
            Return moDetails.ContractID
        End Get
    End Property

    ''' <summary>The expiry month specified as (year * 10000) + (month * 100) + 1</summary>
    Public ReadOnly Property ExpiryDate As Int32
        Get
            ' The packed expiry is kept as it arrived. GetExpiryDate unpacks it into a Date.
            Return moDetails.ExpiryDate
        End Get
    End Property

    ''' <summary> Gets the expiration date </summary>
    ''' <param name="format">Date format</param>
    Friend ReadOnly Property ExpiryDateDisplay(Optional ByVal format As String = "{0:d MMM yyyy}") As String
        Get
            ' return the contracts parts of date as a string 
            Return String.Format(format, GetExpiryDate)
        End Get
    End Property

    ''' <summary>The last trading date.</summary>
    Public ReadOnly Property LastTradingDate As Date
        Get
            Return moDetails.LastTradingDate
        End Get
    End Property

    ''' <summary>The delist date.</summary>
    Public ReadOnly Property DelistDate As Date
        Get
            Return moDetails.DelistDate
        End Get
    End Property

    ''' <summary>The date the exchange delists the market.</summary>
    Public ReadOnly Property ExchangeDelistDate As Date
        Get
            Return moDetails.ExchangeDelistDate
        End Get
    End Property

    ''' <summary>The activation date.</summary>
    Public ReadOnly Property ActivationDate As Date
        Get
            Return moDetails.ActivationDate
        End Get
    End Property

    ''' <summary>The volume increment.</summary>
    Public ReadOnly Property VolumeIncrement As Integer
        Get
            Return moDetails.VolumeIncrement
        End Get
    End Property

    ''' <summary>Defines the relative ratio for strategy markets.</summary>
    Public ReadOnly Property StrategyRatio As Double
        Get
            Return moDetails.StrategyRatio
        End Get
    End Property

    ''' <summary>Defines the minimum price increment.</summary>
    Public ReadOnly Property MinPriceIncrement As Decimal
        Get
            ' Read through the conversion adapter, which holds the copy of the details that the
            ' price maths uses.
            Return CDec(IMarketConversion.MinPriceIncrement)
        End Get
    End Property

    ''' <summary>Defines the number of decimal places.</summary>
    Public ReadOnly Property Decimals As Integer
        Get
            Return moDetails.Decimals
        End Get
    End Property

    ''' <summary>The price-code as used by the exchange.</summary>
    Public ReadOnly Property PriceCode As String
        Get
            Return moDetails.PriceCode
        End Get
    End Property

    ''' <summary>Returns the ISO code for the currency used by the market.</summary>
    Public ReadOnly Property Currency As String
        Get
            ' The contract is known only once ProcessDetails has found it under the market's
            ' exchange. Until then the contract-based properties return empty or default values.
            If moContract IsNot Nothing Then
                Return moContract.Currency
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>The monetary value of a one point move per contract in the denomination currency.</summary>
    Public ReadOnly Property PointValue As Decimal
        Get
            Return IMarketConversion.PointValue
        End Get
    End Property

    ''' <summary>Specifies the types of orders available for this market.</summary>
    Public ReadOnly Property OrderTypes As OrderType
        Get
            Return CType(moDetails.OrderTypes, OrderType)
        End Get
    End Property

    ''' <summary>The contract type of the market.</summary>
    Public ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    ''' <summary>The strategy type of the market.</summary>
    Public ReadOnly Property StrategyType As StrategyType
        Get
            Return moDetails.StrategyType
        End Get
    End Property

    Public ReadOnly Property Legs As LegList
        Get
            Return moLegs
        End Get
    End Property

    ''' <summary>The actual expiry date.</summary>
    Public Function GetExpiryDate() As Date
        ' Floating division followed by Int unpacks the value. For example, 20240301 / 10000 =
        ' 2024.0301 gives year 2024, and (20240301 - 20240000) / 100 = 3.01 gives month 3. The day
        ' is always 1. A zero ExpiryDate gives year 0, which the DateTime constructor rejects with
        ' an exception.
        Return New DateTime(CInt(Int(moDetails.ExpiryDate / 10000)), CInt(Int((moDetails.ExpiryDate - (Int(moDetails.ExpiryDate / 10000) * 10000)) / 100)), 1)
    End Function

    ''' <summary>The contract category.</summary>
    Public ReadOnly Property Category As CategoryType
        Get
            If moContract IsNot Nothing Then
                Return moContract.Category
            Else
                ' Nothing returned for an enum or a Date gives that type's default value, so
                ' callers get the zero enum value or DateTime.MinValue, not a null.
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>The day change time.</summary>
    Public ReadOnly Property DayChangeTime As DateTime
        Get
            If moContract IsNot Nothing Then
                Return moContract.DayChangeTime
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>Special dates for which day change time should be altered.</summary>
    Public ReadOnly Property DayChangeTimeExceptions As String
        Get
            If moContract IsNot Nothing Then
                Return moContract.DayChangeTimeExceptions
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>The alternative day change time for days listed in DayChangeTimeExceptions.</summary>
    Public ReadOnly Property DayChangeTimeAlt As Date
        Get
            If moContract IsNot Nothing Then
                Return moContract.DayChangeTimeAlt
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>The underlying market.</summary>
    Public ReadOnly Property Underlying As Market
        Get

            ' The underlying market is looked up on first use and then cached. If the lookup
            ' returns Nothing, it is tried again on the next access, because the cache is still
            ' empty.
            If moUnderlying Is Nothing AndAlso
               String.IsNullOrWhiteSpace(moDetails.UnderlyingMarketID) = False Then
                moUnderlying = moData.GetMarket(moDetails.UnderlyingMarketID)
            End If

            Return moUnderlying
        End Get
    End Property

    ''' <summary>The strike price for options.</summary>
    Public ReadOnly Property StrikePrice As Decimal?
        Get
            Dim loStrike As Price?

            loStrike = moDetails.StrikePrice

            ' Converts the details' Price? into a Decimal?, keeping a missing strike as Nothing.
            If loStrike Is Nothing Then
                Return Nothing

            Else
                Return CDec(loStrike.Value)
            End If
        End Get
    End Property

    ''' <summary>Returns the trading date applicable to this market.</summary>
    Public Function GetTradeDate() As Date
        If moContract IsNot Nothing Then
            Return moContract.GetTradeDate
        Else
            ' Without a contract there are no day-change rules, so the current date is used.
            Return HighResolutionDateTime.Today
        End If
    End Function

    ''' <summary>Returns the trading date applicable to this market for the specified time.</summary>
    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        If moContract IsNot Nothing Then
            Return moContract.GetTradeDate(pdTime)
        Else
            ' In this fallback the pdTime argument is ignored and today's date is returned.
            Return HighResolutionDateTime.Today
        End If
    End Function

    ''' <summary>Returns a reference to the Host instance.</summary>
    Public ReadOnly Property Host As Host
        Get
            Return moData.Host
        End Get
    End Property

    ''' <summary>
    ''' Prefers the last trade value, then the settlement value. The result is Nothing when neither
    ''' has been set.
    ''' </summary>
    Friend ReadOnly Property TradePrice As Price?
        Get
            ' Return last trade price if available otherwise previous last price.
            If moTradeValue IsNot Nothing Then
                Return moTradeValue
            Else
                Return moSettlementValue
            End If
        End Get
    End Property

    Friend Function GetBidPrice(ByVal pdecWideMarket As Decimal) As Price?
        ' A negative pdecWideMarket turns off the wide-market logic, and only the plain fallback
        ' chain below is used (bid, then trade, then settlement).
        If pdecWideMarket >= 0 Then
            If moBidValue IsNot Nothing AndAlso
               moOfferValue IsNot Nothing Then
                ' The spread is measured in cash through the market's conversion. For example,
                ' with bid 100 and offer 110, the bid is returned only if ToCash of the 10-point
                ' spread is no more than pdecWideMarket.
                If (moOfferValue.Value - moBidValue.Value).ToCash(IMarketConversion) <= pdecWideMarket Then
                    Return moBidValue
                ElseIf moTradeValue IsNot Nothing Then
                    ' On a wide market, a trade above the bid is returned instead of the bid. If
                    ' the trade is not higher, control drops to the chain below, which returns the
                    ' bid. When a trade exists, the settlement branch is never reached.
                    If moTradeValue > moBidValue Then
                        Return moTradeValue
                    End If
                ElseIf moSettlementValue IsNot Nothing Then
                    If moSettlementValue > moBidValue Then
                        Return moSettlementValue
                    End If
                End If
            ElseIf moTradeValue IsNot Nothing Then
                ' With only one side quoted, or none, the trade value (or else the settlement) is
                ' returned even if a bid exists. The result can be Nothing.
                Return moTradeValue
            Else
                Return moSettlementValue
            End If
        End If

        ' This chain is reached when pdecWideMarket is negative, or when a wide market's trade or
        ' settlement is not above the bid. In both of those cases the bid is present.
        If moBidValue IsNot Nothing Then
            Return moBidValue
        ElseIf moTradeValue IsNot Nothing Then
            Return moTradeValue
        Else
            Return moSettlementValue
        End If
    End Function

    Friend Function GetOfferPrice(ByVal pdecWideMarket As Decimal) As Price?
        ' Mirrors GetBidPrice, with the comparisons reversed for the offer side.
        If pdecWideMarket >= 0 Then
            If moBidValue IsNot Nothing AndAlso
               moOfferValue IsNot Nothing Then
                ' For example, with bid 100, offer 110 and a 10-point spread whose cash value is
                ' above the threshold, the method goes on to test trade or settlement against 110.
                If (moOfferValue.Value - moBidValue.Value).ToCash(IMarketConversion) <= pdecWideMarket Then
                    Return moOfferValue
                ElseIf moTradeValue IsNot Nothing Then
                    ' A trade below the offer, such as 105 against 110, is returned instead of the
                    ' offer. Otherwise the chain below returns the offer.
                    If moTradeValue < moOfferValue Then
                        Return moTradeValue
                    End If
                ElseIf moSettlementValue IsNot Nothing Then
                    If moSettlementValue < moOfferValue Then
                        Return moSettlementValue
                    End If
                End If
            ElseIf moTradeValue IsNot Nothing Then
                Return moTradeValue
            Else
                Return moSettlementValue
            End If
        End If

        ' The same fallback order as the bid side: offer, then trade, then settlement.
        If moOfferValue IsNot Nothing Then
            Return moOfferValue
        ElseIf moTradeValue IsNot Nothing Then
            Return moTradeValue
        Else
            Return moSettlementValue
        End If

    End Function

    ''' <summary>Additional details.</summary>
    Public ReadOnly Property Details As String
        Get
            Return moDetails.Details
        End Get
    End Property

    Public ReadOnly Property VTT As String
        Get
            Return moDetails.VTT
        End Get
    End Property

    ''' <summary>Defines the minimum call-auction order price.</summary>
    Public ReadOnly Property MinCabPrice As Decimal?
        Get
            Dim loMinCAB As Price?

            loMinCAB = moDetails.MinCabPrice

            If loMinCAB Is Nothing Then
                Return Nothing

            Else
                Return CDec(loMinCAB.Value)
            End If
        End Get
    End Property

    ''' <summary>Returns true if the market is available for trading.</summary>
    Public ReadOnly Property Enabled As Boolean
        Get
            ' The details message carries a Disabled flag, and this property reports its inverse.
            Return Not moDetails.Disabled
        End Get
    End Property

    ''' <summary>The exchange.</summary>
    Public ReadOnly Property Exchange As Exchange
        Get
            Return moContract.Exchange
        End Get
    End Property

    ''' <summary>The contract.</summary>
    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

#End Region

#Region "- Methods -"
    ''' <summary>Returns an instance of MarketDepth that holds the current depth for the market.</summary>
    Public Function GetDepth() As MarketDepth
        Return moDepth
    End Function

    ''' <summary>Returns an instance of MarketIndicativeOpen that holds the current indicative open values for the market.</summary>
    Public Function GetIndicativeOpen() As MarketIndicativeOpen
        Return moIndicativeOpen
    End Function

    ''' <summary>Returns an instance of MarketTrade that holds the last trade details for the market.</summary>
    Public Function GetTrade() As MarketTrade
        Return moTrade
    End Function

    ''' <summary>Returns an instance of MarketSettlement that holds the last settlement details for the market.</summary>
    Public Function GetSettlement() As MarketSettlement
        Return moSettlement
    End Function

    ''' <summary>Returns an instance of MarketHighLow that holds the highs and lows for the market.</summary>
    Public Function GetHighLow() As MarketHighLow
        Return moHighLow
    End Function

    ''' <summary>Returns an instance of MarketPriceLimits that holds the limit prices for the market.</summary>
    Public Function GetPriceLimits() As MarketPriceLimits
        Return moPriceLimits
    End Function

    ''' <summary>Returns the market description.</summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function

    ''' <summary>Resubscribe following reconnection.</summary>
    Friend Sub Resubscribe()
        ' Resends the current subscription without going through DepthSubscribe, so no
        ' MarketCheckSubscription event fires and the market count is not changed.
        If Me.DepthBuffer <> T4.DepthBuffer.Off Then
            SubscribeToDepth(False)
        End If
    End Sub

    ''' <summary>Subscribe the current client to the specified depth buffer and levels for this market.</summary>
    ''' <param name="penBuffer">The depth buffer mode.</param>
    ''' <param name="penLevels">The depth levels.</param>
    Public Sub DepthSubscribe(ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        ' Captured before any field changes, because the fields are overwritten just before
        ' SubscribeToDepth is called.
        Dim lbWasBuffered As Boolean = (Me.DepthBuffer <> T4.DepthBuffer.Off)
        ' Buffer modes outside the listed set are replaced by Smart and traced. Listed modes pass
        ' through unchanged.
        Select Case penBuffer
            Case DepthBuffer.Off,
                 DepthBuffer.Smart,
                 DepthBuffer.Full,
                 DepthBuffer.SETSLevel2,
                 DepthBuffer.SETSLevel3,
                 DepthBuffer.ShenzhenLevel2

            Case Else
                Trace.WriteLine(String.Format("Market::DepthSubscribe [{0}] DepthBuffer.{1} requested but not supported. Changing to DepthBuffer.Smart.", MarketID, penBuffer.ToString), "T4API")
                penBuffer = DepthBuffer.Smart

        End Select

        ' A request that matches the current buffer and levels does nothing at all: no event, no
        ' message and no change to the count.
        If Me.DepthBuffer <> penBuffer OrElse
           Me.DepthLevels <> penLevels Then

            ' The args start with the requested values, and handlers may overwrite them.
            Dim loEventData As New MarketCheckSubscriptionEventArgs(Me, penBuffer, penLevels)

            RaiseMarketCheckSubscription(loEventData)

            ' The values a handler sets are checked again, and any unsupported buffer silently
            ' becomes Smart. The second comparison below can then find nothing to change, for
            ' example when a handler puts back the current settings.
            Select Case loEventData.DepthBuffer
                Case DepthBuffer.Off,
                     DepthBuffer.Full,
                     DepthBuffer.Smart,
                     DepthBuffer.SETSLevel2,
                     DepthBuffer.SETSLevel3,
                     DepthBuffer.ShenzhenLevel2

                Case Else
                    loEventData.DepthBuffer = DepthBuffer.Smart

            End Select

            If Me.DepthBuffer <> loEventData.DepthBuffer OrElse
               Me.DepthLevels <> loEventData.DepthLevels Then

                ' MarketData's count tracks only transitions between Off and not-Off. Going from
                ' Off to Full increments it, going from Smart to Off decrements it, and going from
                ' Smart to Full leaves it unchanged.
                If Me.DepthBuffer = DepthBuffer.Off AndAlso
                   loEventData.DepthBuffer <> DepthBuffer.Off Then
                    moData.IncrementMarketCount()

                ElseIf Me.DepthBuffer <> DepthBuffer.Off AndAlso
                       loEventData.DepthBuffer = DepthBuffer.Off Then
                    moData.DecrementMarketCount()

                End If

                ' The fields must hold the new values before SubscribeToDepth is called, because
                ' it builds the outgoing message from them.
                menDepthBuffer = loEventData.DepthBuffer
                menDepthLevels = loEventData.DepthLevels

                SubscribeToDepth(lbWasBuffered)

            End If
        End If
    End Sub

    ''' <summary>Subscribe the current client to the specified depth buffer [DepthBuffer.Smart] and level [DepthLevels.One].</summary>
    Public Sub DepthSubscribe()
        DepthSubscribe(DepthBuffer.Smart, DepthLevels.One)
    End Sub

    ''' <summary>Unsubscribes the client to the markets depth and all associated feeds.</summary>
    Public Sub DepthUnsubscribe()
        DepthSubscribe(DepthBuffer.Off, DepthLevels.One)
    End Sub

    Private Sub SubscribeToDepth(ByVal pbChangeOnly As Boolean)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Market::SubscribeToDepth Market: " & MarketID & ", Buffer: " & menDepthBuffer.ToString & ", Levels: " & menDepthLevels.ToString, "T4API")
        End If

        ' Each new subscription starts by deriving trades from depth messages until a dedicated
        ' trade message shows up again.
        mbGettingTradeFeed = False
        Dim loMsgMarketDepthSubscribe As New MsgMarketDepthSubscribe()
        loMsgMarketDepthSubscribe.MarketID = moDetails.MarketID
        loMsgMarketDepthSubscribe.ExchangeID = moDetails.ExchangeID
        loMsgMarketDepthSubscribe.Group = moDetails.Group
        loMsgMarketDepthSubscribe.ContractID = moDetails.ContractID
        loMsgMarketDepthSubscribe.DepthBuffer = menDepthBuffer
        loMsgMarketDepthSubscribe.DepthLevels = menDepthLevels
        ' The subscribe message is sent even when the buffer is Off, which is how an unsubscribe
        ' reaches the Host.
        moData.Host.SendMessage(loMsgMarketDepthSubscribe, False)

        ' On unsubscribe, the depth-related caches are reset to empty objects and the trade volume
        ' and history are cleared. Settlement, high/low, price limits and the cached trade, bid
        ' and offer values are kept.
        If menDepthBuffer = DepthBuffer.Off Then
            moDepth = New MarketDepth
            moTrade = New MarketTrade
            moIndicativeOpen = New MarketIndicativeOpen
            TradeVolume.Clear()
            TradeHistory.Clear()
        End If
    End Sub

    ''' <summary> Checks whether a depth buffer mode is set. </summary>
    ''' <seealso cref="MarketUtil.IsDepthBufferSet">MarketUtil.IsDepthBufferSet</seealso>
    Public Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthBufferSet(penCheckFor, penCheckIn)
    End Function

    ''' <summary> Checks whether the buffer has a trade feed attached. </summary>
    ''' <seealso cref="MarketUtil.IsDepthTradeFeed">MarketUtil.IsDepthTradeFeed</seealso>
    Public Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthTradeFeed(penDepthBuffer)
    End Function

    Friend Sub DeInitialiseConnectionData()
        If Me.DepthBuffer <> DepthBuffer.Off Then
            ' Empty depth, trade and indicative-open objects replace the cached ones. The depth
            ' update event then lets handlers show an empty book. History and volume are not
            ' touched here.
            moDepth = New MarketDepth
            moTrade = New MarketTrade
            moIndicativeOpen = New MarketIndicativeOpen

            RaiseMarketDepthUpdate(moDepth, moIndicativeOpen)
        End If
    End Sub

    Friend Sub ProcessDepth(ByVal poMessage As MsgMarketDepthD)
        ' Depth messages are ignored while unsubscribed. ProcessSnapshot inherits this rule for
        ' the depth and reject messages it forwards here.
        If Me.DepthBuffer <> DepthBuffer.Off Then
            ' Trace reporting (market mode)
            Dim lnPriorMode As MarketMode = moDepth.Mode

            ' Process the depth levels
            moDepth = New MarketDepth(poMessage)
            ' The whole book and the indicative open are rebuilt from the message on each update,
            ' not merged into the previous ones.
            moIndicativeOpen = New MarketIndicativeOpen(poMessage)

            ' Process the trade data
            If mbGettingTradeFeed = False Then
                ' We are not subscribed to the trade feed. We are receiving it
                ' from the depth feed, if at all.

                Dim lbIsNewTrade As Boolean

                ' A trade is treated as new only when the total traded volume has grown and the
                ' cached trade already had a time. For example, cached 500 at a set time and
                ' incoming 520 counts as new. The first depth message after a reset (time ticks 0)
                ' only seeds the trade and reports nothing.
                lbIsNewTrade =
                    ((poMessage.GetTrade.TotalTradedVolume > moTrade.TotalTradedVolume)) AndAlso
                    ((moTrade.Time.Ticks > 0))

                ' The cached trade is replaced even when it is not new, so the volume comparison
                ' always uses the latest total.
                moTrade = New MarketTrade(poMessage.GetTrade)

                ' Handle trade history
                If lbIsNewTrade Then
                    ' New trades reach the history, the volume and the MarketTrade event only when
                    ' the depth mode's integer value is 2, 3 or 4. In any other mode the trade is
                    ' cached silently.
                    Select Case CInt(moDepth.Mode)
                        Case 2 To 4
                            TradeHistory.ProcessDepthTrade(moTrade)
                            TradeVolume.ProcessDepthTrade(moTrade)
                            UpdateTradeValue()
                            UpdateBestBidValue()
                            UpdateBestOfferValue()

                            RaiseMarketTrade(moTrade)

                    End Select
                End If
            End If

            ' Report the depth update
            UpdateTradeValue()
            ' Runs on every depth update, whether or not a trade was found, so the best bid and
            ' offer reflect the new book before the event is raised.
            UpdateBestBidValue()
            UpdateBestOfferValue()

            ' Handlers receive the objects just stored, which are the same ones GetDepth and
            ' GetIndicativeOpen now return.
            RaiseMarketDepthUpdate(moDepth, moIndicativeOpen)

            ' Trace reporting (market mode)
            If lnPriorMode <> moDepth.Mode Then
                ' Only mode changes are traced, using the mode captured before the book was
                ' replaced.
                Trace.WriteLine(String.Format("Market::ProcessDepth [{0}] Mode changed from [{1}] to [{2}]", MarketID, lnPriorMode, moDepth.Mode), "T4API")
            End If
        End If
    End Sub

    Friend Sub ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTradeD)
        If Me.DepthBuffer <> DepthBuffer.Off Then
            Dim lbIsNewTrade As Boolean = False

            ' Once the trade feed is active, every trade message counts as new. Before that, a
            ' message is new if its total volume is larger than the cached one, or if its total
            ' volume is negative and its time is later than the cached trade's. The flag is set
            ' after this test, so the first trade message still goes through the volume and time
            ' checks.
            If mbGettingTradeFeed Then
                lbIsNewTrade = True
            ElseIf (moTrade.TotalTradedVolume < poMessage.TotalTradedVolume) Then
                lbIsNewTrade = True
            ElseIf (poMessage.TotalTradedVolume < 0) AndAlso
                   (moTrade.Time < poMessage.Time) Then
                lbIsNewTrade = True
            End If

            ' If the trade is not a repeat, then report it.
            mbGettingTradeFeed = True

            ' A message judged to be a repeat still switches the market over to the trade feed,
            ' because the flag above is set regardless.
            If lbIsNewTrade Then
                ' A Host-wide TradeSummary setting, or an OrderVolumes list with one entry or
                ' none, means the trade is processed as a single trade.
                If Host.TradeSummary OrElse
                   (poMessage.OrderVolumes Is Nothing) OrElse
                   (poMessage.OrderVolumes.Length <= 1) Then
                    ' Trades will be published as individual trades.
                    ProcessMarketDepthTradeImp(poMessage)

                Else
                    ' Report one trade for each order volume, accumulating
                    ' the total traded volume.
                    Dim lnIDCount As Integer = (poMessage.TotalTradedVolume - poMessage.LastTradeVolume)

                    ' Splits one trade into a trade for each order volume, with a running total
                    ' that starts at the total before this trade. For example, total 1000, last
                    ' volume 6 and OrderVolumes {2, -4} give a start of 994, then trades of 2
                    ' (total 996) and 4 (total 1000).
                    For Each lnVolume As Integer In poMessage.OrderVolumes
                        ' Order volumes may arrive signed, so only their size is used for the
                        ' volume and the running total.
                        lnVolume = Math.Abs(lnVolume)

                        ' Only the fields assigned below are copied from the original message.
                        ' Each synthetic trade keeps the original price, time and trade count.
                        Dim loMsg As New MsgMarketDepthTradeD()

                        loMsg.AtBidOrOffer = poMessage.AtBidOrOffer
                        loMsg.Delayed = poMessage.Delayed
                        loMsg.DueToSpread = poMessage.DueToSpread
                        loMsg.LastTradePrice = poMessage.LastTradePrice
                        loMsg.MarketID = poMessage.MarketID
                        loMsg.MarketIdent = poMessage.MarketIdent
                        loMsg.Time = poMessage.Time
                        loMsg.LastTradeVolume = lnVolume
                        lnIDCount += loMsg.LastTradeVolume
                        loMsg.TotalTradedVolume = lnIDCount
                        loMsg.TotalTradeCount = poMessage.TotalTradeCount

                        ProcessMarketDepthTradeImp(loMsg)

                    Next

                End If

            End If

        End If

    End Sub

    Private Sub ProcessMarketDepthTradeImp(ByVal poMessage As MsgMarketDepthTradeD)
        ' MarketTrade.ProcessDepthTrade returns the trade to cache, and it replaces the cached one
        ' before anything else reads it.
        moTrade = moTrade.ProcessDepthTrade(poMessage)

        ' History and volume take the updated trade, and the cached price values are refreshed
        ' before the event, so handlers that call GetTrade or read prices see this trade.
        TradeHistory.ProcessDepthTrade(moTrade)
        TradeVolume.ProcessDepthTrade(moTrade)
        UpdateTradeValue()
        UpdateBestBidValue()
        UpdateBestOfferValue()

        RaiseMarketTrade(moTrade)

    End Sub

    Friend Sub ProcessSettlement(ByVal poMessage As MsgMarketSettlementD)
        ' Settlement is taken even while depth is Off, so the settlement fallback in the price
        ' helpers can be filled without a depth subscription.
        moSettlement = New MarketSettlement(poMessage)

        ' A new settlement can change which value UpdateTradeValue keeps, because a trade older
        ' than the settlement time is no longer used.
        UpdateTradeValue()
        UpdateBestBidValue()
        UpdateBestOfferValue()

        RaiseMarketSettlement(moSettlement)
    End Sub

    Friend Sub ProcessSnapshot(ByVal poMessage As MsgMarketSnapshotD)
        ' Messages inside the snapshot are handled in the order they appear, through the same
        ' Process methods used for live messages, so each one is subject to their rules, such as
        ' ignoring depth while Off.
        For Each loMessage As Message In poMessage
            Select Case loMessage.MessageType
                Case MessageType.MarketDepthReject
                    ' A depth reject is turned into a MsgMarketDepthD, so it replaces the book and
                    ' raises a depth update like any other depth message.
                    ProcessDepth(New MsgMarketDepthD(CType(loMessage, MsgMarketDepthSubscribeReject)))
                Case MessageType.MarketDepth
                    ProcessDepth(CType(loMessage, MsgMarketDepthD))
                Case MessageType.MarketHighLow
                    ProcessHighLow(CType(loMessage, MsgMarketHighLowD))
                Case MessageType.MarketPriceLimits
                    ProcessPriceLimits(CType(loMessage, MsgMarketPriceLimitsD))
                Case MessageType.MarketTradeHistory
                    ProcessTradeHistory(CType(loMessage, MsgMarketTradeHistoryD))
                Case MessageType.MarketTradeVolume
                    ProcessTradeVolume(CType(loMessage, MsgMarketTradeVolumeD))
                Case MessageType.MarketSettlement
                    ProcessSettlement(CType(loMessage, MsgMarketSettlementD))
                ' Any other message type, details messages included, is traced and skipped, and
                ' the loop moves on to the next message.
                Case Else
                    Trace.WriteLine("Market::ProcessMarketSnapshot [" & MarketID & "] Unexpected message type: " & loMessage.MessageType.ToString, "Error")
            End Select
        Next
    End Sub

    Friend Sub ProcessHighLow(ByVal poMessage As MsgMarketHighLowD)
        ' The message is accepted when it is Nothing, when its trade date is later than the last
        ' accepted one, or when the trade date is the same and it carries a nonzero high that
        ' differs from the low. A same-day message with high equal to low is ignored. OrElse stops
        ' a Nothing message from being read.
        If poMessage Is Nothing OrElse
           poMessage.TradeDate > moHighLowMessage.TradeDate OrElse
           (poMessage.TradeDate = moHighLowMessage.TradeDate AndAlso
            poMessage.HighPrice.Equals(poMessage.LowPrice) = False AndAlso
            poMessage.HighPrice.HasValue AndAlso poMessage.HighPrice.Value <> 0L) Then
            ' The MarketHighLow is built even from a Nothing message, but the comparison message
            ' below is kept, so a later message is still compared against the last real one.
            moHighLow = New MarketHighLow(poMessage)
            If poMessage IsNot Nothing Then moHighLowMessage = poMessage

            RaiseMarketHighLow(moHighLow)
        End If
    End Sub

    Friend Sub ProcessPriceLimits(ByVal poMessage As MsgMarketPriceLimitsD)
        ' Price limits are always accepted and replace the cached object, whatever the
        ' subscription state.
        moPriceLimits = New MarketPriceLimits(poMessage)

        RaiseMarketPriceLimits(moPriceLimits)
    End Sub

    Friend Sub ProcessTradeVolume(ByVal poMessage As MsgMarketTradeVolumeD)
        If Me.DepthBuffer <> DepthBuffer.Off Then
            ' The volume profile is given the cached trade's total traded volume together with the
            ' message.
            TradeVolume.ProcessTradeVolume(poMessage, moTrade.TotalTradedVolume)
        End If
    End Sub

    Friend Sub ProcessTradeHistory(ByVal poMessage As MsgMarketTradeHistoryD)
        If Me.DepthBuffer <> DepthBuffer.Off Then
            ' History messages are dropped while unsubscribed, in line with the history being
            ' cleared when depth is switched Off.
            TradeHistory.ProcessTradeHistory(poMessage)
        End If
    End Sub

    Friend Sub ProcessDetails(ByVal poMessage As MsgMarketDetails)
        ' The new message object replaces the old one, so properties that read moDetails see it at
        ' once.
        moDetails = poMessage
        ' The conversion adapter keeps its own details object and takes the changes into it, so
        ' price maths follows the new increments and decimals.
        IMarketConversion.Update(moDetails)
        ' Clearing the cached underlying makes the Underlying property, used a few lines below,
        ' look up the new UnderlyingMarketID.
        moUnderlying = Nothing

        ' Find the contract in the exchange collection if it is there.
        Dim loExchange As Exchange = moData.Exchanges(moDetails.ExchangeID)

        ' If the exchange is not found, moContract keeps whatever contract it held before.
        If loExchange IsNot Nothing Then
            moContract = loExchange.Contracts(moDetails.ContractID)
        End If

        ' A new LegList is built over the new message's legs, so a LegList obtained earlier still
        ' points at the old message.
        moLegs = New LegList(moDetails.Legs, moData)
        ' Strike details are parsed from the contract type and the Details text, and are needed
        ' for the strike computation that follows.
        moStrikeDetails = MarketUtil.GetMarketStrikeDetails(moDetails.ContractType, moDetails.Details)

        ' A strike is worked out only when the message has none and both the contract and the
        ' underlying market can be found. Reading Underlying here triggers its lookup.
        If (moDetails.StrikePrice Is Nothing) AndAlso
           (moContract IsNot Nothing) AndAlso
           (Underlying IsNot Nothing) Then
            ' Only contract types with integer values 1 to 3 get a derived strike. Other types
            ' keep a missing strike.
            Select Case CInt(moDetails.ContractType)
                Case 1 To 3

                    ' The strike is computed with the underlying market's conversion, from the
                    ' market's and the contract's strike details, and written back into the stored
                    ' details message.
                    moDetails.StrikePrice = Price.FromStrike(Underlying.IMarketConversion, moStrikeDetails, moContract.StrikeDetails)

            End Select
        End If

        ' Trace
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("Market::ProcessDetails Market: " & moDetails.Description & ", " & moDetails.MarketID, "T4API")
        End If

        ' Raised last, after the contract, legs and strike are all in place.
        RaiseMarketDetails()
    End Sub

    Private Function UpdateTradeValue() As Boolean

        Dim newSettlement As Decimal?
        newSettlement = Nothing
        ' A settlement counts only when its time is set. A blank settlement object (time ticks 0)
        ' never overwrites the cached value.
        If moSettlement.Time.Ticks > 0 Then
            newSettlement = moSettlement.Price
        End If

        If newSettlement IsNot Nothing Then
            ' The cached value is replaced only when the price differs. Neither value is ever
            ' reset to Nothing in this method, so the last known value persists.
            If moSettlement.Price.Equals(moSettlementValue) = False Then
                moSettlementValue = Price.FromDecimalN(newSettlement)
            End If
        End If

        Dim newTrade As Decimal?
        newTrade = Nothing
        ' A trade with no volume is ignored.
        If moTrade.Volume > 0 Then
            ' A trade is used when it has no time, or when it happened after the settlement. A
            ' trade from before the latest settlement therefore does not replace the cached trade
            ' value.
            If moTrade.Time.Ticks = 0 OrElse moTrade.Time > moSettlement.Time Then
                newTrade = moTrade.Price
            End If
        End If

        If newTrade IsNot Nothing Then
            If moTrade.Price.Equals(moTradeValue) = False Then
                moTradeValue = Price.FromDecimalN(newTrade)
            End If
        End If

        Return False

    End Function

    Private Function UpdateBestBidValue() As Boolean
        Dim newBid As Decimal?
        Dim lbIsLive As Boolean

        newBid = Nothing

        ' The top bid counts only when it has volume. An empty first level leaves no bid.
        If moDepth.Bids.Count > 0 AndAlso moDepth.Bids(0).Volume > 0 Then
            newBid = moDepth.Bids(0).Price
        End If

        ' Implied bids are considered only when bit 4096 of OrderTypes is set and the top implied
        ' level has volume. The higher of the two wins, so an outright 100 against an implied 101
        ' gives 101.
        If moDepth.ImpliedBids.Count > 0 AndAlso moDepth.ImpliedBids(0).Volume > 0 AndAlso (CInt(Me.OrderTypes) And 4096) = 4096 Then
            If newBid IsNot Nothing Then
                If moDepth.ImpliedBids(0).Price > newBid Then
                    newBid = moDepth.ImpliedBids(0).Price
                End If
            Else
                newBid = moDepth.ImpliedBids(0).Price
            End If
        End If

        ' Returns True when the cached bid changed. An empty book clears the cached bid to
        ' Nothing, so GetBidPrice falls back to trade or settlement.
        If newBid IsNot Nothing Then
            If newBid.Equals(moBidValue) = False Then
                moBidValue = Price.FromDecimalN(newBid)
                lbIsLive = True
            End If
        ElseIf moBidValue IsNot Nothing Then
            moBidValue = Nothing
            lbIsLive = True
        End If

        Return lbIsLive
    End Function

    Private Function UpdateBestOfferValue() As Boolean
        Dim newOffer As Decimal?
        Dim lbIsLive As Boolean

        newOffer = Nothing

        ' Mirrors the bid side: the top offer counts only when it has volume.
        If moDepth.Offers.Count > 0 AndAlso moDepth.Offers(0).Volume > 0 Then
            newOffer = moDepth.Offers(0).Price
        End If

        ' With bit 4096 set, the lower of the outright and implied offers wins, so 105 against an
        ' implied 104 gives 104.
        If moDepth.ImpliedOffers.Count > 0 AndAlso moDepth.ImpliedOffers(0).Volume > 0 AndAlso (CInt(Me.OrderTypes) And 4096) = 4096 Then
            If newOffer IsNot Nothing Then
                If moDepth.ImpliedOffers(0).Price < newOffer Then
                    newOffer = moDepth.ImpliedOffers(0).Price
                End If
            Else
                newOffer = moDepth.ImpliedOffers(0).Price
            End If
        End If

        ' The cached offer is set, replaced or cleared to Nothing in the same way as the bid, and
        ' True reports a change.
        If newOffer IsNot Nothing Then
            If newOffer.Equals(moOfferValue) = False Then
                moOfferValue = Price.FromDecimalN(newOffer)
                lbIsLive = True
            End If
        ElseIf moOfferValue IsNot Nothing Then
            moOfferValue = Nothing
            lbIsLive = True
        End If

        Return lbIsLive
    End Function

    ''' <summary>Converts a price to its display string.</summary>
    Public Function PriceToDisplay(ByVal pdecPrice As Decimal?) As String
        ' Uses FromDecimalN so that a Nothing price can be passed to the display conversion.
        Return Price.ToDisplay(IMarketConversion, Price.FromDecimalN(pdecPrice))
    End Function

    ''' <summary>Converts a display string to a price.</summary>
    Public Function DisplayToPrice(ByVal psDisplay As String) As Decimal?
        Dim loPrice As Price?

        ' The result is Nothing when the display text cannot be turned into a Price.
        loPrice = Price.FromDisplay(IMarketConversion, psDisplay)

        If loPrice Is Nothing Then
            Return Nothing
        Else
            Return CDec(loPrice.Value)
        End If
    End Function

    ''' <summary>Converts a price to its cash value.</summary>
    Public Function PriceToCash(ByVal pdecPrice As Decimal) As Decimal
        ' This method and the ones after it wrap the decimal in a Price, call the matching Price
        ' operation with this market's conversion, and convert the result back to Decimal.
        Return New Price(pdecPrice).ToCash(IMarketConversion)
    End Function

    ''' <summary>Converts a cash value to a price.</summary>
    Public Function CashToPrice(ByVal pdecCash As Decimal) As Decimal
        Return CDec(Price.FromCash(IMarketConversion, pdecCash))
    End Function

    ''' <summary>Adds a number of price increments to a price.</summary>
    Public Function AddPriceIncrements(ByVal pdecIncrements As Decimal, ByVal pdecPrice As Decimal) As Decimal
        Return CDec(New Price(pdecPrice).AddIncrements(IMarketConversion, pdecIncrements))
    End Function

    ''' <summary>Returns true if the price is valid for this market.</summary>
    Public Function ValidatePrice(ByVal pdecPrice As Decimal) As Boolean
        Return New Price(pdecPrice).IsValid(IMarketConversion)
    End Function

    ''' <summary>Rounds a price up to a valid price.</summary>
    Public Function RoundPriceUp(ByVal pdecPrice As Decimal) As Decimal
        Return CDec(New Price(pdecPrice).RoundUp(IMarketConversion))
    End Function

    ''' <summary>Rounds a price down to a valid price.</summary>
    Public Function RoundPriceDown(ByVal pdecPrice As Decimal) As Decimal
        Return CDec(New Price(pdecPrice).RoundDown(IMarketConversion))
    End Function

    ''' <summary>Converts a price to its real decimal value.</summary>
    Public Function PriceToReal(ByVal pdecPrice As Decimal) As Decimal
        Return New Price(pdecPrice).ToRealDecimal(IMarketConversion)
    End Function

    ''' <summary>Converts a real decimal value to a price.</summary>
    Public Function RealToPrice(ByVal pdecReal As Decimal) As Decimal
        Return CDec(Price.FromRealDecimal(IMarketConversion, pdecReal))
    End Function

    ''' <summary>Converts a price to its clearing decimal value.</summary>
    Public Function PriceToClearing(ByVal pdecPrice As Decimal) As Decimal
        Return New Price(pdecPrice).ToClearingDecimal(IMarketConversion)
    End Function

    ''' <summary>Converts a clearing decimal value to a price.</summary>
    Public Function ClearingToPrice(ByVal pdecClearing As Decimal) As Decimal
        Return CDec(Price.FromClearingDecimal(IMarketConversion, pdecClearing))
    End Function

    ' Conversion Imp
    Friend Class IMarketConversionImp
        Implements Price.IMarketConversion

        ''' <summary>
        ''' Starts as the same object as the market's first details message. Update merges later
        ''' messages into it and never swaps it for another.
        ''' </summary>
        Private moDetails As MsgMarketDetails
        ''' <summary>
        ''' Nothing unless the details carry a non-empty VTT or a MinCabPrice. Price code reads it
        ''' through the VPT property.
        ''' </summary>
        Private moVPT As VPT = Nothing

        Public Sub New(ByVal poDetails As MsgMarketDetails)
            moDetails = poDetails
            InitDetails()
        End Sub

        Private Sub InitDetails()
            ' The VPT is rebuilt from the current VTT, MarketID, MinCabPrice and
            ' MinPriceIncrement, so it has to be recreated whenever those details change.
            If String.IsNullOrEmpty(moDetails.VTT) = False OrElse
               moDetails.MinCabPrice IsNot Nothing Then
                ' Set to the actual message. Price conversion must
                ' track its changes.
                moVPT = New VPT(moDetails.VTT,
                                moDetails.MarketID,
                                moDetails.MinCabPrice,
                                moDetails.MinPriceIncrement)

            Else
                moVPT = Nothing

            End If
        End Sub

        Public Sub Update(ByVal poDetails As MsgMarketDetails)
            ' ApplyChanges merges the new message into the held details object instead of
            ' replacing it.
            moDetails.ApplyChanges(poDetails)
            If moDetails.Changed Then
                InitDetails()
            End If
            InitDetails()
        End Sub

        Public ReadOnly Property ClearingDecimals As Integer Implements Price.IMarketConversion.ClearingDecimals
            Get
                Return moDetails.ClearingDecimals
            End Get
        End Property

        Public ReadOnly Property Decimals As Integer Implements Price.IMarketConversion.Decimals
            Get
                Return moDetails.Decimals
            End Get
        End Property

        Public ReadOnly Property MarketID As String Implements Price.IMarketConversion.MarketID
            Get
                Return moDetails.MarketID
            End Get
        End Property

        Public ReadOnly Property MinPriceIncrement As T4.Price Implements Price.IMarketConversion.MinPriceIncrement
            Get
                Return moDetails.MinPriceIncrement
            End Get
        End Property

        Public ReadOnly Property PointValue As Decimal Implements Price.IMarketConversion.PointValue
            Get
                Return moDetails.PointValue
            End Get
        End Property

        Public ReadOnly Property PriceCode As String Implements Price.IMarketConversion.PriceCode
            Get
                Return moDetails.PriceCode
            End Get
        End Property

        Public ReadOnly Property RealDecimals As Integer Implements Price.IMarketConversion.RealDecimals
            Get
                Return moDetails.RealDecimals
            End Get
        End Property

        Public ReadOnly Property VPT As T4.VPT Implements Price.IMarketConversion.VPT
            Get
                Return moVPT
            End Get
        End Property

        Public ReadOnly Property MinCabPrice As T4.Price? Implements Price.IMarketConversion.MinCabPrice
            Get
                Return moDetails.MinCabPrice
            End Get
        End Property

        ''' <summary>
        ''' The yield properties all return zero.
        ''' </summary>
        Public ReadOnly Property YieldBasis As Integer Implements Price.IMarketConversion.YieldBasis
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldParValue As Double Implements Price.IMarketConversion.YieldParValue
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldPaymentsPerYear As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldRate As Double Implements Price.IMarketConversion.YieldRate
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldRedemption As Double Implements Price.IMarketConversion.YieldRedemption
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldValueDenominator As Integer Implements Price.IMarketConversion.YieldValueDenominator
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldYears As Integer Implements Price.IMarketConversion.YieldYears
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Assigned only in the constructor. Because the field is ReadOnly, ProcessDetails changes
    ''' conversions through Update instead of replacing the adapter.
    ''' </summary>
    Friend ReadOnly IMarketConversion As IMarketConversionImp

    ''' <summary>
    ''' A read-only view over the legs of one details message, handing out LegItem wrappers that can
    ''' resolve each leg's market.
    ''' </summary>
    Public Class LegList

        Private moLegList As MsgMarketDetails.LegList
        Private moData As MarketData

        Friend Sub New(ByVal poLegList As MsgMarketDetails.LegList, ByVal poData As MarketData)
            moData = poData
            moLegList = poLegList
        End Sub

        ''' <summary>Returns the requested item from the collection.</summary>
        ''' <param name="index">The index of the leg.</param>
        ''' <value>Returns a LegItem instance.</value>
        Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
            Get
                ' A new LegItem is built on every access, so each call looks up the leg's market
                ' again and returns a different object.
                Return New LegItem(moLegList(index), moData)
            End Get
        End Property

        ''' <summary>Returns the number of items in the collection.</summary>
        ''' <value>Returns the counter as an Integer.</value>
        Public ReadOnly Property Count As Integer
            Get
                Return moLegList.Count
            End Get
        End Property

    End Class

    Public Class LegItem
        Private moLeg As MsgMarketDetails.LegItem
        Private moLegMarket As Market

        ''' <summary>
        ''' The leg's market is resolved once, at construction, through MarketData.GetMarket, and
        ''' the result is kept for the Market property.
        ''' </summary>
        Friend Sub New(ByVal poLeg As MsgMarketDetails.LegItem, ByVal poData As MarketData)
            moLeg = poLeg
            moLegMarket = poData.GetMarket(moLeg.MarketID)
        End Sub

        Public ReadOnly Property MarketID As String
            Get
                Return moLeg.MarketID
            End Get
        End Property

        Public ReadOnly Property Market As Market
            Get
                Return moLegMarket
            End Get
        End Property

        Public ReadOnly Property Volume As Integer
            Get
                Return moLeg.Volume
            End Get
        End Property

        Public ReadOnly Property Delta As Decimal?
            Get
                ' The leg's delta goes through Price.FromInvariant and is returned as Nothing when
                ' that conversion yields Nothing.
                Dim lnDelta As T4.Price? = T4.Price.FromInvariant(moLeg.Delta)

                If lnDelta Is Nothing Then
                    Return Nothing
                Else
                    Return CDec(lnDelta.Value)
                End If
            End Get
        End Property

        Public ReadOnly Property Price As Decimal?
            Get
                ' Converts the leg's Price? to a Decimal?, keeping a missing price as Nothing.
                Dim loPrice As T4.Price? = moLeg.Price

                If loPrice Is Nothing Then
                    Return Nothing
                Else
                    Return CDec(loPrice.Value)
                End If
            End Get
        End Property


    End Class

#End Region

End Class
End Namespace
