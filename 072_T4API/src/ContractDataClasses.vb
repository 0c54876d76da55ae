' Wraps incoming contract and market-depth messages in read-only objects and keeps per-contract
' state between messages. A ContractList creates each Contract on the first details message for
' its contract ID and passes that message and later ones to it. The Contract replaces its details,
' rebuilds strike details and merges relations into its ContractRelationList. Contract also holds
' lazily built market lists, one for live and one for expired markets, and flags for the trade and
' quote feeds so Resubscribe can resend them. It raises ContractFeed for each snapshot, trade or
' quote message routed to it. MarketDepth exposes the four sides of one depth message through
' DepthList views that hold the message's own lists by reference.
Imports System
Imports T4.Messages
Imports T4.Core
Imports System.Runtime.CompilerServices
Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Read-only view over one MsgMarketDepthD; Time, Mode, Flags and the change properties all read
''' through to the message or its mode data on each access.
''' </summary>
Public Class MarketDepth
    Private ReadOnly moMsg As MsgMarketDepthD
    Private ReadOnly moDepth As MsgMarketDepthD.DepthData
    Private ReadOnly moMode As MsgMarketDepthD.ModeData
    Public ReadOnly Bids As New DepthList
    Public ReadOnly Offers As New DepthList
    Public ReadOnly ImpliedBids As New DepthList
    Public ReadOnly ImpliedOffers As New DepthList

    ''' <summary>
    ''' Builds the view over a newly constructed, empty depth message, so the four lists hold
    ''' whatever that message's GetDepth returns.
    ''' </summary>
    Friend Sub New()
        moMsg = New MsgMarketDepthD
        moDepth = moMsg.GetDepth
        moMode = moMsg.GetMode

        Bids.ProcessDepth(moDepth.Bids)
        Offers.ProcessDepth(moDepth.Offers)
        ImpliedBids.ProcessDepth(moDepth.ImpliedBids)
        ImpliedOffers.ProcessDepth(moDepth.ImpliedOffers)
    End Sub

    ''' <summary>
    ''' Depth and mode must be fetched before the lists are wired, because ProcessDepth stores the
    ''' message's lists and Count and both indexers read that stored list directly.
    ''' </summary>
    Friend Sub New(poMessage As MsgMarketDepthD)
        moMsg = poMessage
        moDepth = moMsg.GetDepth
        moMode = moMsg.GetMode

        Bids.ProcessDepth(moDepth.Bids)
        Offers.ProcessDepth(moDepth.Offers)
        ImpliedBids.ProcessDepth(moDepth.ImpliedBids)
        ImpliedOffers.ProcessDepth(moDepth.ImpliedOffers)
    End Sub

    Public ReadOnly Property Time As Date
        Get
            Return moMsg.Time
        End Get
    End Property

    Public ReadOnly Property Mode As MarketMode
        Get
            Return moMode.Mode
        End Get
    End Property

    Public ReadOnly Property Flags As MarketFlags2
        Get
            Return moMode.Flags
        End Get
    End Property

    ''' <summary>
    ''' Wraps one depth line; the indexers create a new wrapper on every read, so two reads of the
    ''' same level give distinct objects over the same line.
    ''' </summary>
    Public Class DepthItem
        Private moItem As MsgMarketDepthD.DepthLine

        Friend Sub New(poItem As MsgMarketDepthD.DepthLine)
            moItem = poItem
        End Sub

        Public ReadOnly Property Price As Decimal
            Get
                Return moItem.Price
            End Get
        End Property

        Public ReadOnly Property Volume As Integer
            Get
                Return moItem.Volume
            End Get
        End Property

        Public ReadOnly Property NumOfOrders As Integer
            Get
                Return moItem.NumOfOrders
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One side of the book; it owns no data of its own, and until ProcessDepth has run its Count
    ''' and indexers have no list to read.
    ''' </summary>
    Public Class DepthList

        Private moList As List(Of MsgMarketDepthD.DepthLine)

        Friend Sub New()
        End Sub

        Friend Sub ProcessDepth(poList As List(Of MsgMarketDepthD.DepthLine))
            moList = poList
        End Sub

        ''' <summary>
        ''' Position 0 is whatever the message puts first; an out-of-range index throws from the
        ''' List, while a Nothing entry returns Nothing instead of an item.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As DepthItem
            Get
                Dim oItem As MsgMarketDepthD.DepthLine
                oItem = moList(index)
                If oItem Is Nothing Then
                    Return Nothing
                Else
                    Return New DepthItem(oItem)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Linear scan returning the first line whose price equals poPrice exactly, or Nothing when
        ''' no line matches or the list is empty. Example: lines at 100.25 and 100.50 with a lookup
        ''' of 100.5 match the second, since Decimal equality ignores trailing zeros.
        ''' </summary>
        Default Public ReadOnly Property Item(poPrice As Decimal) As DepthItem
            Get
                For Each oItem As MsgMarketDepthD.DepthLine In moList
                    If oItem.Price = poPrice Then
                        Return New DepthItem(oItem)
                    End If
                Next
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

    End Class

    Public ReadOnly Property ChangeBuffer As DepthBuffer
        Get
            Return moMsg.ChangeBuffer
        End Get
    End Property

    Public ReadOnly Property ChangeLevel As DepthLevels
        Get
            Return moMsg.ChangeLevel
        End Get
    End Property

End Class

''' <summary>
''' Holds one contract's details and relations, caches its market lists and feed flags, and turns
''' routed feed messages into ContractFeed events.
''' </summary>
Public Class Contract
    Public Event ContractFeed(ByVal e As ContractFeedEventArgs)

    ''' <summary>
    ''' Exceptions from subscriber handlers are caught and written to the trace as errors, so a
    ''' throwing handler does not escape into the ProcessContract* caller; handlers after the
    ''' throwing one in the invocation list are not run.
    ''' </summary>
    Private Sub RaiseContractFeed(e As ContractFeedEventArgs)
        Try
            RaiseEvent ContractFeed(e)
        Catch ex As Exception
            Trace.WriteLine("Contract::RaiseContractFeed Error in user event handler: " & _
            ex.ToString, "Error")
        End Try
    End Sub

    Private moData As MarketData

    ''' <summary>
    ''' Starts as an empty details message, so the read-through properties return its defaults
    ''' instead of failing before ProcessContractDetails runs.
    ''' </summary>
    Private moDetails As New MsgContractDetails2
    Private moStrikeDetails As ContractStrikeDetails
    ''' <summary>
    ''' Both market lists start as Nothing and are built on first use, by a callback GetMarkets
    ''' overload or by a filter result; Nothing means that category has not been requested yet.
    ''' </summary>
    Private moMarkets As MarketList = Nothing
    Private moExpiredMarkets As MarketList = Nothing
    Private moRelations As ContractRelationList
    Private moExchange As Exchange
    ''' <summary>
    ''' Raw schedule text that moTradingSchedule was parsed from, used as its cache key.
    ''' </summary>
    Private msLastTradingSchedule As String = ""
    Private moTradingSchedule As TradingSchedule = Nothing

    ''' <summary>
    ''' Builds a TradeDate from the current details on every call, so a newer details message is
    ''' picked up, and evaluates it at the host's remote time, not the local clock.
    ''' </summary>
    Public Function GetTradeDate() As Date
        Dim oTradeDate As New TradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, moDetails.DayChangeTimeAlt)
        Return oTradeDate.GetTradeDate(Host.RemoteTime)
    End Function

    ''' <summary>
    ''' Same as the overload above, but for a caller-supplied time.
    ''' </summary>
    Public Function GetTradeDate(pdTime As Date) As Date
        Dim oTradeDate As New TradeDate(moDetails.DayChangeTime, moDetails.DayChangeTimeExceptions, moDetails.DayChangeTimeAlt)
        Return oTradeDate.GetTradeDate(pdTime)
    End Function

    Public ReadOnly Property DayChangeTime As Date
        Get
            Return moDetails.DayChangeTime
        End Get
    End Property

    Public ReadOnly Property DayChangeTimeExceptions As String
        Get
            Return moDetails.DayChangeTimeExceptions
        End Get
    End Property

    Public ReadOnly Property DayChangeTimeAlt As Date
        Get
            Return moDetails.DayChangeTimeAlt
        End Get
    End Property

    Public ReadOnly Property Currency As String
        Get
            Return moDetails.Currency
        End Get
    End Property

    Public ReadOnly Property Category As CategoryType
        Get
            Return moDetails.Category
        End Get
    End Property

    Friend ReadOnly Property StrikeDetails As ContractStrikeDetails
        Get
            Return moStrikeDetails
        End Get
    End Property

    Protected ReadOnly Property TradingScheduleData As String
        Get
            Return moDetails.TradingSchedule
        End Get
    End Property

    ''' <summary>
    ''' Reparses only when the raw text changes or nothing is cached; the Nothing check covers a
    ''' first read whose text still equals the initial empty cache key.
    ''' </summary>
    Public ReadOnly Property TradingSchedule As TradingSchedule
        Get
            Dim oData As String = TradingScheduleData
            If oData <> msLastTradingSchedule OrElse moTradingSchedule Is Nothing Then
                msLastTradingSchedule = oData
                moTradingSchedule = New TradingSchedule(oData)
            End If
            Return moTradingSchedule
        End Get
    End Property

    ''' <summary>
    ''' The relation list is created here so ProcessContractDetails can merge into it; the details
    ''' themselves arrive later.
    ''' </summary>
    Friend Sub New(poData As MarketData, poExchange As Exchange)
        moData = poData
        moExchange = poExchange
        moRelations = New ContractRelationList(moData.Host, Me)
    End Sub

    ''' <summary>
    ''' Details and strike details are replaced wholesale, but relations are merged by key with
    ''' GetOrAdd, so an existing relation keeps its earlier data and relations absent from the new
    ''' message remain.
    ''' </summary>
    Friend Sub ProcessContractDetails(poMessage As MsgContractDetails2)
        moDetails = poMessage
        moStrikeDetails = New ContractStrikeDetails(moDetails.StrikeDetails)
        moRelations.ProcessContractRelationDetails(poMessage)
    End Sub

    ''' <summary>
    ''' Forwards only to the live list; if it has not been created the update is dropped, and the
    ''' expired list gets no single-market updates here.
    ''' </summary>
    Friend Sub ProcessFilterMarket(poMarket As Market, pbNew As Boolean)
        If moMarkets IsNot Nothing Then
            moMarkets.ProcessFilterMarket(poMarket, pbNew)
        End If
    End Sub

    ''' <summary>
    ''' A filter result seeds a list only at the moment that list is created; if the list already
    ''' exists the result is ignored.
    ''' </summary>
    Friend Sub ProcessFilterMarket(poMarkets As List(Of Market), pbIncludeExpired As Boolean)
        If pbIncludeExpired Then
            If moExpiredMarkets Is Nothing Then
                moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, True)
                moExpiredMarkets.ProcessFilterResult(poMarkets)
            End If
        Else
            If moMarkets Is Nothing Then
                moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, False)
                moMarkets.ProcessFilterResult(poMarkets)
            End If
        End If
    End Sub

    Public ReadOnly Property Host As Host
        Get
            Return moData.Host
        End Get
    End Property

    Public ReadOnly Property ContractID As String
        Get
            Return moDetails.ContractID
        End Get
    End Property

    Public ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return moDetails.Description
        End Get
    End Property

    ''' <summary>
    ''' Synchronous lookup with no request behind it: it returns a list only once it exists and
    ''' reports Complete, otherwise Nothing. A callback overload is needed to start loading.
    ''' </summary>
    Public Function GetMarkets() As MarketList
        Return GetMarkets(False)
    End Function

    Public Function GetMarkets(pbIncludeExpired As Boolean) As MarketList
        If pbIncludeExpired Then
            If moExpiredMarkets IsNot Nothing AndAlso moExpiredMarkets.Complete Then
                Return moExpiredMarkets
            End If
        Else
            If moMarkets IsNot Nothing AndAlso moMarkets.Complete Then
                Return moMarkets
            End If
        End If
        Return Nothing
    End Function

    Public Sub GetMarkets(poCallback As OnMarketListComplete)
        GetMarkets(poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Creates the live list on first use and hands the callback and tag to it; later calls reuse
    ''' the same list.
    ''' </summary>
    Public Sub GetMarkets(poCallback As OnMarketListComplete, poTag As Object)
        If moMarkets Is Nothing Then
            moMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, False)
        End If
        moMarkets.GetMarkets(poCallback, poTag)
    End Sub

    ''' <summary>
    ''' These overloads bypass the cached lists and ask MarketData directly for markets by expiry
    ''' date and strategy type, taking the exchange ID from the owning Exchange rather than from the
    ''' details message.
    ''' </summary>
    Public Sub GetMarkets(piExpiryDate As Integer, penStrategyType As StrategyType, poCallback As OnMarketListComplete)
        moData.GetMarkets(Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, poCallback, Nothing)
    End Sub

    Public Sub GetMarkets(piExpiryDate As Integer, penStrategyType As StrategyType, poCallback As OnMarketListComplete, poTag As Object)
        moData.GetMarkets(Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, poCallback, poTag)
    End Sub

    Public Sub GetMarkets(pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
        GetMarkets(pbIncludeExpired, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Expired requests use a separate list built with the expired flag set; non-expired ones go
    ''' through the overload above, so both paths share one live list.
    ''' </summary>
    Public Sub GetMarkets(pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, poTag As Object)
        If pbIncludeExpired Then
            If moExpiredMarkets Is Nothing Then
                moExpiredMarkets = New MarketList(moData, moDetails.ExchangeID, moDetails.ContractID, True)
            End If
            moExpiredMarkets.GetMarkets(poCallback, poTag)
        Else
            GetMarkets(poCallback, poTag)
        End If
    End Sub

    Public Sub GetMarkets(piExpiryDate As Integer, penStrategyType As StrategyType, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete)
        moData.GetMarkets(Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, pbIncludeExpired, poCallback, Nothing)
    End Sub

    Public Sub GetMarkets(piExpiryDate As Integer, penStrategyType As StrategyType, pbIncludeExpired As Boolean, poCallback As OnMarketListComplete, poTag As Object)
        moData.GetMarkets(Exchange.ExchangeID, ContractID, piExpiryDate, penStrategyType, pbIncludeExpired, poCallback, poTag)
    End Sub


    Public ReadOnly Property Relations As ContractRelationList
        Get
            Return moRelations
        End Get
    End Property

    ''' <summary>
    ''' Before any details arrive this reflects the empty message's Disabled default.
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean
        Get
            Return Not moDetails.Disabled
        End Get
    End Property

    Public ReadOnly Property Exchange As Exchange
        Get
            Return moExchange
        End Get
    End Property

    ''' <summary>
    ''' Each Begin* method builds its request object, queues ProcessRequest on the thread pool and
    ''' returns the object at once, before the request has been processed.
    ''' </summary>
    Public Function BeginRequestChartData(pdtStartDate As Date, pdtEndDate As Date, penDataType As ChartDataType, poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim oReq As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oReq.ProcessRequest, Nothing)
        Return oReq
    End Function

    ''' <summary>
    ''' Same as the overload above, with start and end times passed on alongside the date range.
    ''' </summary>
    Public Function BeginRequestChartData(pdtStartDate As Date, pdtEndDate As Date, pdtStartTime As Date, pdtEndTime As Date, penDataType As ChartDataType, poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim oReq As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oReq.ProcessRequest, Nothing)
        Return oReq
    End Function

    Public Function BeginRequestActiveMarket(pdTradeDate As Date, poCallback As ActiveMarketRequest.ChartDataCompleteEventHandler) As ActiveMarketRequest
        Dim oReq As New ActiveMarketRequest(Me, pdTradeDate, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oReq.ProcessRequest, Nothing)
        Return oReq
    End Function

    Public Function BeginRequestMarketTradeVolumeData(pdTradeDate As Date, poCallback As ChartDataMarketVolumeRequest.ChartDataCompleteEventHandler) As ChartDataMarketVolumeRequest
        Dim oReq As New ChartDataMarketVolumeRequest(Me, pdTradeDate, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oReq.ProcessRequest, Nothing)
        Return oReq
    End Function

    ''' <summary>
    ''' Also supplies the key ContractComparer sorts on.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Description
    End Function

    ''' <summary>
    ''' Resends subscribe messages only for feeds that are flagged; the quote sequence is reset to
    ''' -1 first so the next sequenced quote sets a fresh baseline.
    ''' </summary>
    Friend Sub Resubscribe()
        If mbTradeFeed Then
            SubscribeTradeFeedImp(True)
        End If
        If mbQuoteFeed Then
            miQuoteSequence = -1
            SubscribeQuoteFeedImp(True)
        End If
    End Sub

    ''' <summary>
    ''' The feed flags record what callers asked for and drive both Resubscribe and the early return
    ''' in Subscribe; miQuoteSequence holds the last non-negative quote sequence seen, with -1
    ''' meaning none.
    ''' </summary>
    Private mbTradeFeed As Boolean = False
    Private mbQuoteFeed As Boolean = False
    Private miQuoteSequence As Integer = -1

    ''' <summary>
    ''' Returns without sending when every requested feed is already flagged, e.g. Subscribe(True,
    ''' False) with quotes on sends nothing. Otherwise it sends for each requested feed, resending
    ''' one already flagged, never turns a feed off, and returns True whatever SendMessage reports.
    ''' </summary>
    Public Function Subscribe(pbQuotes As Boolean, pbTrades As Boolean) As Boolean
        If Not pbQuotes OrElse (pbQuotes AndAlso mbQuoteFeed) Then
            If Not pbTrades OrElse (pbTrades AndAlso mbTradeFeed) Then
                Return True
            End If
        End If

        If pbTrades Then
            mbTradeFeed = True
            SubscribeTradeFeedImp(True)
        End If
        If pbQuotes Then
            mbQuoteFeed = True
            miQuoteSequence = -1
            SubscribeQuoteFeedImp(True)
        End If
        Return True
    End Function

    ''' <summary>
    ''' When either feed is on, unsubscribe messages go out for both feeds, even one never
    ''' subscribed, and both flags are cleared.
    ''' </summary>
    Public Sub Unsubscribe()
        If mbQuoteFeed OrElse mbTradeFeed Then
            SubscribeQuoteFeedImp(False)
            mbQuoteFeed = False
            SubscribeTradeFeedImp(False)
            mbTradeFeed = False
        End If
    End Sub

    ''' <summary>
    ''' The implicit conversion from Message to the derived type succeeds only when the message is
    ''' that type, and throws InvalidCastException otherwise.
    ''' </summary>
    Friend Sub ProcessContractSnapshotResponse(poMessage As Message)
        Dim oMsg As MsgContractSnapshotResponseD = poMessage
        RaiseContractFeed(New ContractFeedEventArgs(Me, oMsg))
    End Sub

#Region " msg: Trade Feed "

    Public ReadOnly Property TradeFeedSubscribed As Boolean
        Get
            Return mbTradeFeed
        End Get
    End Property

    ''' <summary>
    ''' The exchange ID comes straight from the details message and the contract ID through the
    ''' property that reads the same message, so both depend on details having arrived.
    ''' </summary>
    Private Function SubscribeTradeFeedImp(pbSubscribe As Boolean) As Boolean

        Dim oMsg As New MsgContractTradeSubscribe
        oMsg.ExchangeID = moDetails.ExchangeID
        oMsg.ContractID = ContractID
        oMsg.Subscribe = pbSubscribe
        Return Host.SendMessage(oMsg, False)

    End Function

    ''' <summary>
    ''' Trade messages are passed to subscribers unchanged, with no sequence tracking.
    ''' </summary>
    Friend Sub ProcessContractTrade(poMessage As Message)
        Dim oMsg As MsgContractTradeD2 = poMessage
        RaiseContractFeed(New ContractFeedEventArgs(Me, oMsg))
    End Sub
#End Region

#Region " msg: Quote Feed "

    Public ReadOnly Property QuoteFeedSubscribed As Boolean
        Get
            Return mbQuoteFeed
        End Get
    End Property

    Private Function SubscribeQuoteFeedImp(pbSubscribe As Boolean) As Boolean

        Dim oMsg As New MsgContractQuoteSubscribe
        oMsg.ExchangeID = moDetails.ExchangeID
        oMsg.ContractID = ContractID
        oMsg.Subscribe = pbSubscribe
        Return Host.SendMessage(oMsg, False)

    End Function

    ''' <summary>
    ''' Every quote raises ContractFeed whatever its sequence; the sequence only updates the stored
    ''' baseline.
    ''' </summary>
    Friend Sub ProcessContractQuote(poMessage As Message)
        Dim oMsg As MsgContractQuoteD = poMessage
        ' A comparison needs both a baseline and a non-negative incoming sequence; the expected
        ' value is the previous one plus one, e.g. after 41 the next is 42.
        If miQuoteSequence >= 0 AndAlso oMsg.Sequence >= 0 Then
            Dim dif As Integer = miQuoteSequence + 1
            If oMsg.Sequence <> dif Then
            End If
        End If
        ' Negative sequences leave the baseline alone, so an unsequenced quote arriving between 41
        ' and 42 does not shift it.
        If oMsg.Sequence >= 0 Then
            miQuoteSequence = oMsg.Sequence
        End If
        RaiseContractFeed(New ContractFeedEventArgs(Me, oMsg))
    End Sub


#End Region

    ''' <summary>
    ''' Passes the call on to whichever market lists exist; the lists themselves are kept, not
    ''' discarded.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        If moMarkets IsNot Nothing Then
            moMarkets.DeInitialiseConnectionData()
        End If
        If moExpiredMarkets IsNot Nothing Then
            moExpiredMarkets.DeInitialiseConnectionData()
        End If
    End Sub

End Class

''' <summary>
''' Orders contracts by Description with Nothing first; reference-equal contracts compare as 0
''' without reading Description, and String.Compare uses the current culture's rules.
''' </summary>
Friend Class ContractComparer
    Implements IComparer(Of T4.API.Contract)

    Public Function Compare(ByVal x As Contract, ByVal y As Contract) As Integer Implements IComparer(Of Contract).Compare
        If x Is y Then
            Return 0
        ElseIf x Is Nothing Then
            Return -1
        ElseIf y Is Nothing Then
            Return 1
        Else
            Return String.Compare(x.Description, y.Description)
        End If
    End Function

End Class

''' <summary>
''' Contracts of one exchange, keyed by contract ID and created on demand as details messages
''' arrive.
''' </summary>
Public Class ContractList
    Implements IEnumerable(Of Contract)

    Private moExchange As Exchange
    Private moData As MarketData

    ''' <summary>
    ''' A concurrent dictionary, so lookups and enumeration can proceed while details messages add
    ''' contracts.
    ''' </summary>
    Private moDic As New ConcurrentDictionary(Of String, Contract)

    Friend Sub New(poExchange As Exchange, poData As MarketData)
        moExchange = poExchange
        moData = poData
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown ID; a Nothing ID makes TryGetValue throw
    ''' ArgumentNullException.
    ''' </summary>
    Default Public ReadOnly Property Item(ContractID As String) As Contract
        Get
            Dim oContract As Contract = Nothing
            moDic.TryGetValue(ContractID, oContract)
            Return oContract
        End Get
    End Property

    Public Function Contains(ContractID As String) As Boolean
        Return moDic.ContainsKey(ContractID)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Contract) _
        Implements System.Collections.Generic.IEnumerable(Of Contract).GetEnumerator
        ' Enumeration order is unspecified; GetSortedList gives ordered results.
        Return moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Builds a new list on every call, so callers may modify or keep it without affecting the
    ''' dictionary.
    ''' </summary>
    Public Function GetSortedList() As List(Of Contract)
        Dim oList As New List(Of Contract)(moDic.Values)
        oList.Sort(New ContractComparer)
        Return oList
    End Function

    ''' <summary>
    ''' Filtering applies only when permissioned-only is requested and the user's exchange uses QUAREVIA
    ''' data. In that case only contracts whose description MarketUtil recognises as e-mini are
    ''' kept. Every other case returns the full sorted list.
    ''' </summary>
    Public Function GetSortedList(pbPermissionedOnly As Boolean) As List(Of Contract)
        ' A Nothing user exchange fails the filter condition and falls through to the unfiltered
        ' sorted list.
        Dim oUserExchange As UserExchange = moData.Host.MasterUser.Exchanges(moExchange.ExchangeID)
        If pbPermissionedOnly AndAlso oUserExchange IsNot Nothing AndAlso oUserExchange.MarketDataType = MarketDataType.QUAREVIA Then
            Dim oList As New List(Of Contract)
            For Each oContract As API.Contract In moDic.Values
                If MarketUtil.IsEMiniContract(oContract.Description) Then
                    oList.Add(oContract)
                End If
            Next
            oList.Sort(New ContractComparer)
            Return oList
        Else
            Return GetSortedList()
        End If
    End Function

    ''' <summary>
    ''' GetOrAdd creates the contract only on first sight of the ID; later messages update that same
    ''' object, so references callers hold stay current. Under a race the factory may run more than
    ''' once but only one contract is stored. Unlike the multi variant, this raises the
    ''' contract-details notification.
    ''' </summary>
    Friend Sub ProcessContractDetails(poMessage As Message)
        Dim oMsg As MsgContractDetails2 = poMessage
        Dim oContract As API.Contract = moDic.GetOrAdd(oMsg.ContractID, Function(key) New Contract(moData, moExchange))
        oContract.ProcessContractDetails(oMsg)
        moData.RaiseContractDetails(oContract)
    End Sub

    ''' <summary>
    ''' Updates or creates each contract in the batch but raises no per-contract details
    ''' notification.
    ''' </summary>
    Friend Sub ProcessContractDetailsMulti(poMessage As Message)
        Dim oMsg As MsgContractDetailsMulti = poMessage
        For Each oContractDetails As MsgContractDetails2 In oMsg
            Dim oContract As API.Contract = moDic.GetOrAdd(oContractDetails.ContractID _
                , Function(key) New Contract(moData, moExchange))
            oContract.ProcessContractDetails(oContractDetails)
        Next
    End Sub

    Public ReadOnly Property Exchange As Exchange
        Get
            Return moExchange
        End Get
    End Property

End Class

''' <summary>
''' Read-only view of one relation entry from a details message.
''' </summary>
Public Class ContractRelation
    Private moRelation As MsgContractDetails2.Relation
    Public ReadOnly Property ExchangeID As String
        Get
            Return moRelation.ExchangeID
        End Get
    End Property
    Public ReadOnly Property ContractID As String
        Get
            Return moRelation.ContractID
        End Get
    End Property
    Public ReadOnly Property StartDate As Date
        Get
            Return moRelation.StartDate
        End Get
    End Property
    Public ReadOnly Property EndDate As Date
        Get
            Return moRelation.EndDate
        End Get
    End Property
    Public ReadOnly Property ContractType As ContractType
        Get
            Return moRelation.ContractType
        End Get
    End Property

    Public ReadOnly Property Priority As Integer
        Get
            Return moRelation.Priority
        End Get
    End Property

    Friend Sub New(poRelation As MsgContractDetails2.Relation)
        moRelation = poRelation
    End Sub
End Class

''' <summary>
''' Relations of one contract, keyed by exchange ID and contract ID joined with an underscore.
''' </summary>
Public Class ContractRelationList
    Implements IEnumerable(Of ContractRelation)

    Private moHost As Host
    Private moContract As Contract
    Private moDic As New ConcurrentDictionary(Of String, ContractRelation)

    Friend ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

    Friend Sub New(poHost As Host, poContract As Contract)
        moHost = poHost
        moContract = poContract
    End Sub

    ''' <summary>
    ''' The key is built the same way as in ProcessContractRelationDetails, e.g. exchange X and
    ''' contract Y look up "X_Y".
    ''' </summary>
    Default Public ReadOnly Property Item(ExchangeID As String, ContractID As String) As ContractRelation
        Get
            Dim oContractRelation As ContractRelation = Nothing
            moDic.TryGetValue(ExchangeID & "_" & ContractID, oContractRelation)
            Return oContractRelation
        End Get
    End Property

    Public Function Contains(ExchangeID As String, ContractID As String) As Boolean
        Return moDic.ContainsKey(ExchangeID & "_" & ContractID)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ContractRelation) _
        Implements System.Collections.Generic.IEnumerable(Of ContractRelation).GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator _
        Implements System.Collections.IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Adds only relations whose key is new; an existing entry keeps its first data even if the
    ''' message carries different dates or priority.
    ''' </summary>
    Friend Sub ProcessContractRelationDetails(poMessage As MsgContractDetails2)
        For Each oItem As MsgContractDetails2.Relation In poMessage.Relations
            Dim oContractRelation As New ContractRelation(oItem)
            moDic.GetOrAdd(oContractRelation.ExchangeID & "_" & oContractRelation.ContractID, oContractRelation)
        Next
    End Sub

    ''' <summary>
    ''' Returns the first future relation whose start and end strictly bracket the host's remote
    ''' time and whose priority is 5 or more, else Nothing; since dictionary order is unspecified,
    ''' which match wins when several qualify is not defined.
    ''' </summary>
    Friend Function GetUnderlyingFuture() As ContractRelation
        For Each oRelation In Me
            If oRelation.ContractType = T4.ContractType.Future _
                AndAlso oRelation.StartDate < Host.RemoteTime _
                AndAlso oRelation.EndDate > Host.RemoteTime _
                AndAlso oRelation.Priority >= 5 Then
                Return oRelation
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects option relations with priority 5 or more; unlike GetUnderlyingFuture it applies no
    ''' date window.
    ''' </summary>
    Public Function GetOptionsRelations() As List(Of ContractRelation)
        Dim oList As New List(Of ContractRelation)
        For Each oItem As ContractRelation In Me
            If oItem.ContractType = T4.ContractType.Option AndAlso oItem.Priority >= 5 Then
                oList.Add(oItem)
            End If
        Next
        Return oList
    End Function

    ''' <summary>
    ''' Only future contracts get results: same-type relations with priority below 5 and an end date
    ''' before the fixed cutoff literal. Any other contract type yields an empty list, never
    ''' Nothing.
    ''' </summary>
    Public Function GetChartDataRelations() As List(Of ContractRelation)
        Dim oList As New List(Of ContractRelation)
        If moContract.ContractType = ContractType.Future Then

            For Each R As ContractRelation In Me
                If moContract.ContractType = R.ContractType AndAlso R.EndDate < #1/1/2100# AndAlso R.Priority < 5 Then
                    oList.Add(R)
                End If
            Next
        End If

        Return oList
    End Function

End Class
