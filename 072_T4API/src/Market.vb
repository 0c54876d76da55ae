' Keeps a set of markets that match a filter, either one market ID or an exchange and contract
' with optional expiry and strategy, and hands the result to queued callbacks. GetMarkets queues
' the caller's callback and then picks a route: reuse a contract's list and filter it locally, or
' send a market filter request to the server. ProcessFilterResult or OnSourceListComplete then
' fills the dictionary through Add and drains the callbacks. Once complete, markets that arrive
' later are added and raised again as MarketDetails events. The smaller classes give read-only
' views over price limit, settlement, trade, trade history and indicative open message data.
Imports System.Threading
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports T4.Messages


Public Class MarketList
    Implements IEnumerable(Of Market)

    ''' <summary>
    ''' Source of contract and market lookups, of filter registration and of the host used to send
    ''' the filter request.
    ''' </summary>
    Private moData As MarketData
    ''' <summary>
    ''' Keyed by market ID; TryAdd keeps the first instance of each ID, so a market arriving twice
    ''' is stored once.
    ''' </summary>
    Private moDic As New ConcurrentDictionary(Of String, Market)
    ''' <summary>
    ''' Cached sorted snapshot of moDic; Nothing means it must be rebuilt, and Add resets it
    ''' whenever a new key goes in.
    ''' </summary>
    Private moSorted As List(Of Market) = Nothing

    ''' <summary>
    ''' Uppercase GUID unique to this list, sent as the FilterID of the server request.
    ''' </summary>
    Friend ReadOnly FilterID As String
    Public ReadOnly MarketID As String
    Public ReadOnly ExchangeID As String
    Public ReadOnly ContractID As String
    ''' <summary>
    ''' Zero means any expiry when Add tests a market.
    ''' </summary>
    Public ReadOnly ExpiryDate As Integer
    ''' <summary>
    ''' Minus one means any strategy when Add tests a market.
    ''' </summary>
    Public ReadOnly StrategyType As StrategyType
    Public ReadOnly IncludeExpired As Boolean

    ''' <summary>
    ''' Set once a full result has been processed; until then, single-market updates from the server
    ''' or the source list are dropped.
    ''' </summary>
    Private mbComplete As Boolean
    ''' <summary>
    ''' Holds the result of SendMessage, so a second GetMarkets call does not send another request
    ''' while one is outstanding.
    ''' </summary>
    Private mbPending As Boolean
    ''' <summary>
    ''' Callbacks waiting for the list; RaiseMarketListCallbacks removes every queued entry in one
    ''' pass.
    ''' </summary>
    Private moCallbacks As New ConcurrentQueue(Of Callback)
    ''' <summary>
    ''' Being WithEvents, assigning a new list here moves the MarketDetails handler from the old
    ''' list to the new one.
    ''' </summary>
    Private WithEvents moSourceList As MarketList

    Public Delegate Sub MarketDetailsEventHandler(ByVal e As MarketDetailsEventArgs)
    Public Event MarketDetails As MarketDetailsEventHandler

    ''' <summary>
    ''' A handler that throws stops the handlers after it for this event, but the error is traced
    ''' rather than passed back to the caller.
    ''' </summary>
    Private Sub RaiseMarketDetails(ByVal poMarket As Market)
        Try
            RaiseEvent MarketDetails(New MarketDetailsEventArgs(poMarket))
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketDetails Error: " & ex.ToString, "Error")
        End Try
    End Sub
    Private Sub RaiseMarketDetails(ByVal e As MarketDetailsEventArgs)
        Try
            RaiseEvent MarketDetails(e)
        Catch ex As Exception
            Trace.WriteLine("MarketList::RaiseMarketDetails Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Friend ReadOnly Property Complete As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Dim moContract As Contract = Nothing

    ''' <summary>
    ''' Looked up on first read and cached; if the lookup returns Nothing, it is tried again on the
    ''' next read.
    ''' </summary>
    Public ReadOnly Property Contract As Contract
        Get
            If moContract Is Nothing Then
                moContract = moData.GetContract(ExchangeID, ContractID)
            End If
            Return moContract
        End Get
    End Property

    ''' <summary>
    ''' Whole-contract filter: empty MarketID, expiry 0 and strategy -1 make Add accept every market
    ''' of this exchange and contract.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, _
    ByVal psExchangeID As String, _
    ByVal psContractID As String, _
    ByVal pbIncludeExpired As Boolean)

        moData = poData
        FilterID = UCase(Guid.NewGuid.ToString)
        Me.MarketID = ""
        Me.ExchangeID = psExchangeID
        Me.ContractID = psContractID
        Me.ExpiryDate = 0
        Me.StrategyType = -1
        Me.IncludeExpired = pbIncludeExpired
    End Sub

    Friend Sub New(ByVal poData As MarketData, _
    ByVal psExchangeID As String, _
    ByVal psContractID As String, _
    ByVal piExpiryDate As Integer, _
    ByVal penStrategyType As StrategyType, _
    ByVal pbIncludeExpired As Boolean)

        moData = poData
        FilterID = UCase(Guid.NewGuid.ToString)
        Me.MarketID = ""
        Me.ExchangeID = psExchangeID
        Me.ContractID = psContractID
        Me.ExpiryDate = piExpiryDate
        Me.StrategyType = penStrategyType
        Me.IncludeExpired = pbIncludeExpired
    End Sub

    ''' <summary>
    ''' Single-market filter; when the ID is not yet a known market, such as a new spread, exchange
    ''' and contract stay empty.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, _
    ByVal psMarketID As String, _
    ByVal pbIncludeExpired As Boolean)

        moData = poData
        FilterID = UCase(Guid.NewGuid.ToString)
        Me.MarketID = psMarketID

        Dim loMarket As Market = moData.GetMarket(psMarketID)
        If loMarket IsNot Nothing Then
            Me.ExchangeID = loMarket.ExchangeID
            Me.ContractID = loMarket.ContractID
        Else
            Me.ExchangeID = ""
            Me.ContractID = ""
        End If

        Me.ExpiryDate = 0
        Me.StrategyType = -1
        Me.IncludeExpired = pbIncludeExpired
    End Sub

    ''' <summary>
    ''' Returns Nothing for an unknown ID instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal MarketID As String) As Market
        Get
            Dim loMarket As Market = Nothing
            moDic.TryGetValue(MarketID, loMarket)
            Return loMarket
        End Get
    End Property

    Public Function Contains(ByVal MarketID As String) As Boolean
        Return moDic.ContainsKey(MarketID)
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return moDic.Count
        End Get
    End Property

    ''' <summary>
    ''' Values of a ConcurrentDictionary is a snapshot in no set order; use GetSortedList for
    ''' ordering.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Market) Implements System.Collections.Generic.IEnumerable(Of Market).GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    Public Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moDic.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Every caller gets the same cached list instance until the next successful Add, so callers
    ''' should not change it.
    ''' </summary>
    Public Function GetSortedList() As List(Of Market)
        ' Read and rebuild the cache under the same lock as Add, so a list built here is never
        ' stored after Add has cleared it.
        SyncLock moDic
            Dim loList As List(Of Market) = moSorted
            If loList Is Nothing Then
                loList = New List(Of Market)(moDic.Values)
                loList.Sort(New MarketComparer)
                moSorted = loList
            End If
            Return loList
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the first enabled market in sorted order with the given strategy and details; when
    ''' none matches and pbReturnSomething is set, it returns the first sorted market even if
    ''' disabled, and Nothing for an empty list.
    ''' </summary>
    Friend Function GetFirstMarket(ByVal penStrategyType As StrategyType, ByVal psMarketDetails As String, ByVal pbReturnSomething As Boolean) As Market
        Dim loList As List(Of Market) = GetSortedList()
        For Each loMarket As Market In loList
            If loMarket.Enabled AndAlso loMarket.StrategyType = penStrategyType AndAlso loMarket.Details = psMarketDetails Then
                Return loMarket
            End If
        Next
        If loList.Count > 0 AndAlso pbReturnSomething Then
            Return loList(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' With piExpiry 0, the expiry of the first enabled option market of that strategy becomes the
    ''' target. For sorted option expiries 10, 10, 20, that gives 10 and two markets. On error it
    ''' traces and returns what was collected so far.
    ''' </summary>
    Friend Function GetFirstOptionMarkets(ByVal penStrategyType As StrategyType, ByVal piExpiry As Integer) As ArrayList
        Dim loNew As New ArrayList

        Try
            Dim loList As List(Of Market) = GetSortedList()

            Dim liExpiry As Integer = piExpiry

            For Each loMarket As Market In loList
                If loMarket.Enabled AndAlso loMarket.StrategyType = penStrategyType Then
                    Select Case loMarket.ContractType
                        Case ContractType.CallOption, ContractType.PutOption, ContractType.Option
                            If liExpiry = 0 Then
                                liExpiry = loMarket.ExpiryDate
                            End If
                            If loMarket.ExpiryDate = liExpiry Then
                                loNew.Add(loMarket)
                            End If
                    End Select
                End If
            Next

        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketList::GetFirstOptionMarkets Error: {0}", ex.ToString), "Error")
        End Try

        Return loNew
    End Function

    ''' <summary>
    ''' Each market still passes Add's filter, then the list is marked complete and every waiting
    ''' callback gets Success.
    ''' </summary>
    Friend Sub ProcessFilterResult(ByVal poCol As List(Of Market))
        For Each loMarket As Market In poCol
            Add(loMarket)
        Next
        mbComplete = True
        mbPending = False
        RaiseMarketListCallbacks(MarketListEventArgs.StatusType.Success)
    End Sub

    Friend Sub ProcessFilterMarket(ByVal poMarket As Market, _
    ByVal pbNew As Boolean)
        ' Before the first full result, updates are ignored, because that result will carry the
        ' full set.
        If mbComplete Then
            Add(poMarket)
            RaiseMarketDetails(poMarket)
        End If
    End Sub

    ''' <summary>
    ''' Forwards additions from the list that supplied the initial result, once this list is
    ''' complete.
    ''' </summary>
    Private Sub moSourceList_MarketDetails(e As MarketDetailsEventArgs) Handles moSourceList.MarketDetails
        If mbComplete Then
            Add(e.Market)
            RaiseMarketDetails(e)
        End If
    End Sub

    Private Sub Add(ByVal poMarket As Market)
        ' AndAlso binds tighter than OrElse, so this reads as: a set MarketID that matches, or no
        ' MarketID with matching exchange and contract plus the expiry and strategy wildcards. For
        ' example, ExpiryDate 0 and StrategyType -1 accept every market of the contract.
        If Not String.IsNullOrWhiteSpace(MarketID) AndAlso poMarket.MarketID = MarketID OrElse _
        String.IsNullOrWhiteSpace(MarketID) AndAlso _
        poMarket.ExchangeID = ExchangeID AndAlso _
        poMarket.ContractID = ContractID AndAlso _
        (poMarket.ExpiryDate = ExpiryDate OrElse ExpiryDate = 0) AndAlso _
        (poMarket.StrategyType = StrategyType OrElse StrategyType = -1) Then
            ' Same lock as GetSortedList, so the cache reset cannot be lost to a rebuild running
            ' at the same time.
            SyncLock moDic
                If moDic.TryAdd(poMarket.MarketID, poMarket) Then
                    moSorted = Nothing
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The callback is queued first, so whichever route finishes later finds it in moCallbacks.
    ''' </summary>
    Friend Sub GetMarkets(ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
        ' moDic may be empty at this point...

        If poCallback IsNot Nothing Then
            moCallbacks.Enqueue(New Callback(poCallback, poTag))
        End If

        If Not String.IsNullOrWhiteSpace(MarketID) Then
            ' We need to check whether this is an existing market ID, or a Spread subscription request

            Dim loMarket As Market = moData.GetMarket(MarketID)
            ' A known market: fetch the contract's whole list; Add then keeps only the entry whose
            ' ID matches.
            If loMarket IsNot Nothing Then
                ' Either an Outright or an existing Spread
                loMarket.Contract.GetMarkets(IncludeExpired, AddressOf OnSourceListComplete, poTag)
                Return
            End If

            ' Assume a new spread subscription request
            Dim loSpread = New MarketIDGenerator(MarketID)
            If String.IsNullOrWhiteSpace(loSpread.Error) Then
                ' A valid spread market ID
                Dim loContract As Contract = moData.GetContract(loSpread.ExchangeID, loSpread.ContractID)
                If loContract IsNot Nothing Then
                    ' Only with IncludeExpired does the spread take a contract route here;
                    ' otherwise control falls through to the checks below.
                    If IncludeExpired Then
                        ' Several legs: first leg's expiry, any strategy. One non-spread leg:
                        ' first leg's expiry, outrights only. Otherwise: the whole contract.
                        If loSpread.Legs.Count > 1 Then
                            loContract.GetMarkets(loSpread.Legs(0).ExpiryDate, -1, IncludeExpired, AddressOf OnSourceListComplete, poTag)
                        ElseIf loSpread.Legs.Count > 0 AndAlso loSpread.Legs(0).ContractType <> ContractType.Spread Then
                            loContract.GetMarkets(loSpread.Legs(0).ExpiryDate, StrategyType.Outright, IncludeExpired, AddressOf OnSourceListComplete, poTag)
                        Else
                            loContract.GetMarkets(IncludeExpired, AddressOf OnSourceListComplete, poTag)
                        End If
                        Return
                    End If
                End If
            End If

        End If

        ' An expiry or strategy filter without expired markets is served from the contract's full
        ' list and narrowed by Add, not by a server request.
        If Not IncludeExpired AndAlso (ExpiryDate <> 0 OrElse StrategyType <> -1) Then
            Dim loContract As Contract = moData.GetContract(ExchangeID, _
                                                       ContractID)
            If loContract IsNot Nothing Then
                loContract.GetMarkets(IncludeExpired, AddressOf OnSourceListComplete, poTag)
            Else
                RaiseMarketListCallbacks(MarketListEventArgs.StatusType.ContractNotFoundOrPermissioned)
            End If
            Return
        End If

        ' Server route, taken only when no result is held and no request is outstanding; the
        ' filter is registered with moData before sending.
        If Not mbComplete AndAlso Not mbPending Then

            moData.AddFilter(Me)

            Dim loRequest = New MsgMarketFilterRequest

            loRequest.FilterID = FilterID
            loRequest.MarketID = MarketID
            loRequest.ExchangeID = ExchangeID
            loRequest.ContractID = ContractID
            loRequest.ExpiryDate = ExpiryDate
            loRequest.ContractType = -1
            loRequest.StrategyType = StrategyType
            loRequest.IncludeExpired = IncludeExpired

            ' A send that returns False leaves mbPending clear, so the next GetMarkets call sends
            ' again.
            mbPending = moData.Host.SendMessage(loRequest, False)
        End If

        ' When a result is already held, the callback just queued is answered at once; while a
        ' request is pending it waits in the queue.
        If mbComplete Then
            RaiseMarketListCallbacks(MarketListEventArgs.StatusType.Success)
        End If

    End Sub

    ''' <summary>
    ''' The source list's status is passed through unchanged to every waiting callback, including
    ''' failures where no markets are supplied.
    ''' </summary>
    Private Sub OnSourceListComplete(e As MarketListEventArgs)
        ' The moDic list should now be populated...

        If e.Markets IsNot Nothing Then
            For Each loMarket As Market In e.Markets
                Add(loMarket)
            Next
            ' retain a reference to the list otherwise we get notifications for 
            ' every market we there are updates for, ending up with a lot of duplicates.
            moSourceList = e.Markets
        End If

        RaiseMarketListCallbacks(e.Status)
    End Sub

    ''' <summary>
    ''' Each callback is taken off the queue before it runs, so it runs once; a throwing callback is
    ''' traced and the rest still run.
    ''' </summary>
    Private Sub RaiseMarketListCallbacks(ByVal penStatus As MarketListEventArgs.StatusType)
        Dim loCallback As Callback = Nothing
        While moCallbacks.TryDequeue(loCallback)
            Try
                If loCallback.Method IsNot Nothing Then
                    Try
                        loCallback.Method.Invoke(New MarketListEventArgs(Me, loCallback.Tag, penStatus))
                    Catch ex As Exception
                        Trace.WriteLine("MarketList::RaiseMarketListCallbacks Error in user callback: " & ex.ToString, "Error")
                    End Try
                Else
                    Tracing.WarnTrace("MarketList::RaiseMarketListCallbacks No callback method!")
                End If
            Catch ex As Exception
                Trace.WriteLine("MarketList::RaiseMarketListCallbacks Error: " & ex.ToString, "Error")
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Clears both flags so the next GetMarkets sends the filter again; markets already stored are
    ''' kept.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        mbComplete = False
        mbPending = False
    End Sub

    ''' <summary>
    ''' Pairs a completion delegate with the caller's tag, which is returned inside
    ''' MarketListEventArgs.
    ''' </summary>
    Private Class Callback
        Public ReadOnly Method As OnMarketListComplete
        Public ReadOnly Tag As Object
        Public Sub New(ByVal poCallback As OnMarketListComplete, ByVal poTag As Object)
            Method = poCallback
            Tag = poTag
        End Sub
    End Class

End Class

''' <summary>
''' Read-only view of a price limits message; each limit is Nothing when the message carries no
''' value for it.
''' </summary>
Public Class MarketPriceLimits

    Private ReadOnly moMsg As MsgMarketPriceLimitsD

    Friend Sub New(ByVal poMessage As MsgMarketPriceLimitsD)
        moMsg = poMessage
    End Sub

    Public ReadOnly Property HighPrice As Decimal?
        Get
            If moMsg.HighPrice.HasValue Then
                Return CType(moMsg.HighPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property LowPrice As Decimal?
        Get
            If moMsg.LowPrice.HasValue Then
                Return CType(moMsg.LowPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Time As DateTime
        Get
            Return moMsg.Time
        End Get
    End Property

End Class

''' <summary>
''' Read-only settlement view; each price is Nothing when its time is the default DateTime, which
''' has zero ticks.
''' </summary>
Public Class MarketSettlement

    Private ReadOnly moMsg As MsgMarketSettlementD

    Friend Sub New(ByVal poMessage As MsgMarketSettlementD)
        moMsg = poMessage
    End Sub

    Public ReadOnly Property Price As Decimal?
        Get
            If moMsg.SettlementTime.Ticks > 0 Then
                Return CType(moMsg.SettlementPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HeldPrice As Decimal?
        Get
            If moMsg.SettlementHeldTime.Ticks > 0 Then
                Return CType(moMsg.SettlementHeldPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Time As DateTime
        Get
            Return moMsg.SettlementTime
        End Get
    End Property

    Public ReadOnly Property HeldTime As DateTime
        Get
            Return moMsg.SettlementHeldTime
        End Get
    End Property

    Public ReadOnly Property TradeDate As DateTime
        Get
            Return moMsg.SettlementTradeDate
        End Get
    End Property

    Public ReadOnly Property HeldTradeDate As DateTime
        Get
            Return moMsg.SettlementHeldTradeDate
        End Get
    End Property

    Public ReadOnly Property OpenInterest As Integer
        Get
            Return moMsg.OpenInterest
        End Get
    End Property

    Public ReadOnly Property ClearedVolume As Integer
        Get
            Return moMsg.ClearedVolume
        End Get
    End Property

    Public ReadOnly Property VWAPrice As Decimal?
        Get
            If moMsg.VWAPTime.Ticks > 0 Then
                Return CType(moMsg.VWAPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

End Class

''' <summary>
''' Immutable trade snapshot: ProcessDepthTrade builds a new MarketTrade from the result of Copy and
''' leaves this one unchanged.
''' </summary>
Public Class MarketTrade

    Private ReadOnly moTrade As MsgMarketDepthD.TradeData

    Friend Sub New()
        moTrade = New MsgMarketDepthD.TradeData
    End Sub

    Friend Sub New(ByVal poTradeData As MsgMarketDepthD.TradeData)
        moTrade = poTradeData
    End Sub

    Friend Function ProcessDepthTrade(ByVal poMessage As MsgMarketDepthTradeD) As MarketTrade
        Dim loNew As MsgMarketDepthD.TradeData = moTrade.Copy

        ' A trade caused by a spread updates only the spread fields; any other trade updates both
        ' the spread and outright fields.
        If poMessage.DueToSpread Then
            ' Same price as the last trade adds to the running total, and a new price restarts it.
            ' Example: total 5 at 100, then 3 at 100, gives 8; then 2 at 101 gives 2.
            If loNew.LastTradeSpdPrice = poMessage.LastTradePrice Then
                ' Only holding a private copy and no other thread access
                loNew.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
            Else
                loNew.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
            End If
            loNew.LastTradeSpdPrice = poMessage.LastTradePrice
            loNew.LastTradeSpdVolume = poMessage.LastTradeVolume
        Else
            If loNew.LastTradeSpdPrice = poMessage.LastTradePrice Then
                ' Only holding a private copy and no other thread access
                loNew.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
            Else
                loNew.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
            End If
            If loNew.LastTradePrice = poMessage.LastTradePrice Then
                ' Only holding a private copy and no other thread access
                loNew.LastTradeTotalVolume += poMessage.LastTradeVolume
            Else
                loNew.LastTradeTotalVolume = poMessage.LastTradeVolume
            End If
            loNew.LastTradeSpdPrice = poMessage.LastTradePrice
            loNew.LastTradeSpdVolume = poMessage.LastTradeVolume
            loNew.LastTradePrice = poMessage.LastTradePrice
            loNew.LastTradeVolume = poMessage.LastTradeVolume
        End If

        ' A negative total keeps the previous total traded volume.
        If poMessage.TotalTradedVolume >= 0 Then
            loNew.TotalTradedVolume = poMessage.TotalTradedVolume
        End If
        loNew.TotalTradeCount = poMessage.TotalTradeCount
        loNew.DueToSpread = poMessage.DueToSpread
        loNew.AtBidOrOffer = poMessage.AtBidOrOffer
        loNew.Time = poMessage.Time

        Return New MarketTrade(loNew)
    End Function

    Public ReadOnly Property Time As DateTime
        Get
            Return moTrade.Time
        End Get
    End Property

    Public ReadOnly Property TotalTradedVolume As Integer
        Get
            Return moTrade.TotalTradedVolume
        End Get
    End Property

    Public ReadOnly Property TotalTradeCount As Integer
        Get
            Return moTrade.TotalTradeCount
        End Get
    End Property

    ''' <summary>
    ''' Nothing until a trade with positive volume has been seen, so a zero default price is not
    ''' reported.
    ''' </summary>
    Public ReadOnly Property Price As Decimal?
        Get
            If moTrade.LastTradeVolume > 0 Then
                Return CType(moTrade.LastTradePrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moTrade.LastTradeVolume
        End Get
    End Property

    Public ReadOnly Property TotalVolume As Integer
        Get
            Return moTrade.LastTradeTotalVolume
        End Get
    End Property

    ''' <summary>
    ''' Same rule as Price, applied to the spread fields.
    ''' </summary>
    Public ReadOnly Property SpdPrice As Decimal?
        Get
            If moTrade.LastTradeSpdVolume > 0 Then
                Return CType(moTrade.LastTradeSpdPrice, Decimal?)
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SpdVolume As Integer
        Get
            Return moTrade.LastTradeSpdVolume
        End Get
    End Property

    Public ReadOnly Property SpdTotalVolume As Integer
        Get
            Return moTrade.LastTradeSpdTotalVolume
        End Get
    End Property

    Public ReadOnly Property DueToSpread As Boolean
        Get
            Return moTrade.DueToSpread
        End Get
    End Property

    Public ReadOnly Property AtBidOrOffer As BidOffer
        Get
            Return moTrade.AtBidOrOffer
        End Get
    End Property

End Class

''' <summary>
''' Holds the latest trade history message and appends live trades to it.
''' </summary>
Public Class MarketTradeHistory
    Dim moMsg As MsgMarketTradeHistoryD

    Friend Sub New()
        moMsg = New MsgMarketTradeHistoryD
    End Sub

    Friend Sub ProcessTradeHistory(ByVal poMessage As MsgMarketTradeHistoryD)
        ' A replacement must have a later trade date, or the same date and at least as many
        ' entries. Example: same date with 40 entries held and 35 received keeps the held message.
        If moMsg Is Nothing OrElse (poMessage.TradeDate > moMsg.TradeDate OrElse (poMessage.TradeDate = moMsg.TradeDate AndAlso poMessage.GetList().Count >= moMsg.GetList().Count)) Then
            moMsg = poMessage
        End If
    End Sub

    Friend Sub ProcessDepthTrade(ByVal poTrade As MarketTrade)
        ' Only trades that have a price and positive volume are appended; the update is queued and
        ' then flushed at once.
        If poTrade.Price.HasValue AndAlso poTrade.Volume > 0 Then
            moMsg.QueueUpdateTrade(New Price(poTrade.Price.GetValueOrDefault), poTrade.Volume, poTrade.Time)
            moMsg.FlushQueue()
        End If
    End Sub

    ''' <summary>
    ''' Builds a new wrapper on each read over the entry at that index.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As HistoryItem
        Get
            Return New HistoryItem(moMsg.GetList(index))
        End Get
    End Property

    Public ReadOnly Property ItemPrice(ByVal index As Integer) As Decimal
        Get
            Return moMsg.GetList(index).Price
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moMsg.GetList().Count()
        End Get
    End Property

    ''' <summary>
    ''' Queues a clear and flushes it, so the list is emptied at once.
    ''' </summary>
    Friend Sub Clear()
        moMsg.QueueClear()
        moMsg.FlushQueue()
    End Sub

    Public Class HistoryItem
        Dim moItem As MsgMarketTradeHistoryD.TradeHistory

        Friend Sub New(ByVal poItem As MsgMarketTradeHistoryD.TradeHistory)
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

        Public ReadOnly Property Time As DateTime
            Get
                Return moItem.Time
            End Get
        End Property

    End Class

End Class
