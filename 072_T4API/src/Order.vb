' Models one trading order on the client side, keeping its whole state in a single order-update
' message snapshot that nearly every public property reads from. Server messages enter through the
' Process* methods: full updates replace the snapshot, while status, failure, trade and trade-leg
' messages patch chosen fields, and each then raises the matching Account event. Outgoing actions
' run in two stages: a Create* method checks the order's state and writes the wanted values into
' the snapshot, then an Add*Order method copies them into a batch message entry. A performance
' timer started at submission is stopped by the first reply that clears the pending response, and
' the timings feed the nested Speed class.
Option Explicit On

Imports T4.Messages

Public Class Order
    Public ReadOnly Account As Account
    Public ReadOnly Market As API.Market
    ''' <summary>
    ''' Holds the latest known state of the order; it is replaced by a full update and patched in
    ''' place by every other incoming message, so it is the single source for the properties below.
    ''' </summary>
    Private moUpdateMessage As New MsgOrderUpdateD
    ''' <summary>
    ''' Caches the parsed form of the snapshot's ActivationDetails string; it is cleared whenever
    ''' the string may have changed so the ActivationData property parses it again.
    ''' </summary>
    Private moActivationData As ActivationData
    ''' <summary>
    ''' Started when a submission entry is built and cleared by CheckPerformance once the pending
    ''' response is answered; Nothing means no round trip is being timed.
    ''' </summary>
    Private moPerformanceTimer As PerformanceTimer
    ''' <summary>
    ''' Holds a value owned by the caller; the Checked property raises an order update only when it
    ''' changes.
    ''' </summary>
    Private miChecked As Integer
    ''' <summary>
    ''' Holds timings for the submission round trip; it is filled from the local timer and from
    ''' server performance messages.
    ''' </summary>
    Private moSubmissionSpeed As New Speed
    ''' <summary>
    ''' Filled in sequence order; an entry's position in the list is the index it was added under,
    ''' and the Add overloads depend on this to skip trades already held.
    ''' </summary>
    Public ReadOnly Trades As New TradeList
    Public ReadOnly TradeLegs As New TradeLegList
    ''' <summary>
    ''' Callback that GetHistory passes on, receiving this order and the list of its history
    ''' entries.
    ''' </summary>
    Public Delegate Sub OnHistoryComplete(poOrder As Order, poHistory As List(Of OrderHistory))

    ''' <summary>
    ''' Adds a trade only if its index is past the end of the list, so replaying a full update with
    ''' trades 0 to 2 when 2 are already held creates and returns only trade 2; known trades return
    ''' Nothing.
    ''' </summary>
    Friend Function Add(poTrade As MsgOrderUpdateD.Trade, piIndex As Integer) As Trade
        ' Nothing here tells the caller the trade was already held, which is how
        ' ProcessOrderUpdate keeps only new trades.
        If piIndex < Trades.Count Then
            Add = Nothing
        Else
            Dim loTrade As New API.Trade(Me, piIndex, Market, poTrade)
            Trades.Add(loTrade)
            Add = loTrade
        End If
    End Function

    ''' <summary>
    ''' Turns a single-trade message into a trade entry and passes Trades.Count as its index, so the
    ''' trade is always appended.
    ''' </summary>
    Friend Function Add(poMsg As MsgOrderUpdateTradeD) As Trade
        Add = Add(New MsgOrderUpdateD.Trade(poMsg.SequenceOrder, poMsg.Volume, poMsg.Price, poMsg.ResidualVolume, poMsg.Time, poMsg.ExchangeTradeID, poMsg.ExchangeTime, poMsg.ContraTrader, poMsg.ContraBroker, poMsg.TradeDate), Trades.Count)
    End Function

    ''' <summary>
    ''' Works like Add for trade legs: an index below TradeLegs.Count returns Nothing, otherwise the
    ''' leg is created and appended.
    ''' </summary>
    Friend Function AddLeg(poTradeLeg As MsgOrderUpdateD.TradeLeg, piIndex As Integer) As TradeLeg
        If piIndex < TradeLegs.Count Then
            AddLeg = Nothing
        Else
            ' The message's LegIndex selects the market leg this fill belongs to.
            Dim loLeg As Market.LegItem = Market.Legs(poTradeLeg.LegIndex)
            Dim loTradeLeg As New API.TradeLeg(Me, piIndex, loLeg, poTradeLeg)
            TradeLegs.Add(loTradeLeg)
            AddLeg = loTradeLeg
        End If
    End Function

    ''' <summary>
    ''' Turns a single trade-leg message into a leg entry and passes TradeLegs.Count as its index,
    ''' so it is always appended.
    ''' </summary>
    Friend Function AddLeg(poMsg As MsgOrderUpdateTradeLegD) As TradeLeg
        AddLeg = AddLeg(New MsgOrderUpdateD.TradeLeg(poMsg.SequenceOrder, poMsg.LegIndex, poMsg.Volume, poMsg.Price, poMsg.Time, poMsg.ExchangeTradeID, poMsg.ExchangeTime, poMsg.ContraTrader, poMsg.ContraBroker, poMsg.ResidualVolume, poMsg.TradeDate), TradeLegs.Count)
    End Function

    ''' <summary>
    ''' Returns the volume-weighted price of all fills; with 2 lots at 100 and 3 lots at 101 it
    ''' gives (200 + 303) / 5 = 100.6.
    ''' </summary>
    Public Function AverageFillPrice() As Decimal
        Dim lcTotalPrice = 0D
        Dim liTotalVolume = 0
        For Each loTrade In Trades
            lcTotalPrice += loTrade.Price * loTrade.Volume
            liTotalVolume += loTrade.Volume
        Next
        ' With no trades both totals stay 0 and dividing by Math.Max(0, 1) = 1 returns 0 without a
        ' divide-by-zero.
        Return lcTotalPrice / Math.Max(liTotalVolume, 1)
    End Function
    ''' <summary>
    ''' Builds a new order for submission; the rest of the snapshot is filled in later by
    ''' CreateSubmit.
    ''' </summary>
    Friend Sub New(poAccount As Account, poMarket As Market)
        Account = poAccount
        Market = poMarket
        ' The ID is a fresh GUID in upper case, and the trade, tag and pull messages use it to
        ' identify this order.
        moUpdateMessage.UniqueID = UCase(Guid.NewGuid.ToString)
        ' Uses the host's remote clock rather than the local clock, so the submit time lines up
        ' with server timestamps.
        moUpdateMessage.SubmitTime = poAccount.Host.RemoteTime
    End Sub

    ''' <summary>
    ''' Rebuilds an order from a full update message, taking that message as the snapshot and
    ''' loading its trades and legs in order.
    ''' </summary>
    Friend Sub New(poAccount As Account, poMarket As Market, poMessage As MsgOrderUpdateD)
        Account = poAccount
        Market = poMarket

        moUpdateMessage = poMessage
        ' Indexes start at 0 and match list positions, because the lists are empty on construction
        ' and each Add appends.
        Dim liIndex = 0
        For Each loMsgTrade As MsgOrderUpdateD.Trade In poMessage.Trades
            Call Add(loMsgTrade, liIndex)
            liIndex += 1
        Next
        liIndex = 0
        For Each loMsgTLeg As MsgOrderUpdateD.TradeLeg In poMessage.TradeLegs
            Call AddLeg(loMsgTLeg, liIndex)
            liIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Finishes timing a request: it runs only when the stored snapshot was waiting for a response,
    ''' the incoming message reports no pending response, and a timer is running.
    ''' </summary>
    Private Sub CheckPerformance(penResponsePending As ResponsePending, poMsgPerf As MsgOrderPerformance3)
        ' This reads the old ResponsePending from the snapshot, so every caller must run it before
        ' the snapshot is replaced or patched.
        If (moUpdateMessage.ResponsePending <> ResponsePending.None) AndAlso (penResponsePending = ResponsePending.None) AndAlso (moPerformanceTimer IsNot Nothing) Then
            ' Reports the elapsed time to the host, labelled with the kind of request that was
            ' pending.
            Account.Host.Performance.UpdateOrderSpeed(moPerformanceTimer.StopMilliseconds, moUpdateMessage.ExchangeID, moUpdateMessage.ResponsePending)
            Select Case moUpdateMessage.ResponsePending
                ' For a creation, the elapsed time also becomes the API duration in
                ' moSubmissionSpeed, and an entry for this order is added to the outgoing
                ' performance message with its other three durations set to 0.
                Case ResponsePending.Create
                    moSubmissionSpeed.Update(moPerformanceTimer.ElapsedMilliseconds)
                    poMsgPerf.Add(moUpdateMessage.UniqueID, moPerformanceTimer.ElapsedMilliseconds, 0, 0, 0)
                Case Else
            End Select
            ' Clearing the timer makes later replies skip this block until a new submission starts
            ' a timer.
            moPerformanceTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Handles a full update: timings are checked against the old state first, then the whole
    ''' snapshot is replaced and any trades or legs not yet held are added.
    ''' </summary>
    Friend Sub ProcessOrderUpdate(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
        Dim loMessage = DirectCast(poMessage, MsgOrderUpdateD)

        Call CheckPerformance(loMessage.ResponsePending, poMsgPerf)

        moUpdateMessage = loMessage
        ' The new snapshot may carry different ActivationDetails, so the cached parse is dropped.
        moActivationData = Nothing

        ' The message lists all trades from the start, so the running index lines up with list
        ' positions and Add returns only the ones past the current count.
        Dim liIndex = 0
        Dim loTradeList As New List(Of Trade)
        For Each loMsgTrade As MsgOrderUpdateD.Trade In loMessage.Trades
            Dim loTrade = Add(loMsgTrade, liIndex)
            If loTrade IsNot Nothing Then
                loTradeList.Add(loTrade)
            End If
            liIndex += 1
        Next

        liIndex = 0
        Dim loTradeLegList As New List(Of TradeLeg)
        For Each loMsgTLeg As MsgOrderUpdateD.TradeLeg In loMessage.TradeLegs
            Dim loTradeLeg = AddLeg(loMsgTLeg, liIndex)
            If loTradeLeg IsNot Nothing Then
                loTradeLegList.Add(loTradeLeg)
            End If
            liIndex += 1
        Next
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::ProcessOrderUpdate " & poMessage.UniqueID & ", Trades: " & Trades.Count & ", TradeLegs: " & TradeLegs.Count, "T4API")
        End If
        ' Only the newly added trades and legs are raised; the True flag goes with full-update
        ' events, while the single-message handlers pass False.
        Call Account.RaiseOrderTrade(Me, loTradeList, True)
        Call Account.RaiseOrderTradeLeg(Me, loTradeLegList, True)
        Call Account.RaiseOrderUpdate(Me, True)
    End Sub

    ''' <summary>
    ''' Stores server-side timings for this order and raises the performance event only when
    ''' Speed.Update reports a change and all four durations are present.
    ''' </summary>
    Friend Function ProcessOrderPerformance(poMessage As MsgOrderPerformance3, poUpdate As MsgOrderPerformance3.Order) As Boolean
        ProcessOrderPerformance = moSubmissionSpeed.Update(poMessage, poUpdate)
        If (ProcessOrderPerformance) Then
            Call Account.RaiseOrderPerformance(Me, poMessage.Historical)
        End If
    End Function

    ''' <summary>
    ''' Handles a rejected request by patching the snapshot instead of replacing it, since the
    ''' failure message carries only a few fields.
    ''' </summary>
    Friend Sub ProcessOrderFailed(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
        Dim loMessage = DirectCast(poMessage, MsgOrderUpdateFailedD)

        Call CheckPerformance(loMessage.ResponsePending, poMsgPerf)

        ' The casts to MsgOrderUpdateBaseD in this file read members through that base type.
        moUpdateMessage.Change = loMessage.Change
        moUpdateMessage.ExchangeTime = DirectCast(loMessage, MsgOrderUpdateBaseD).ExchangeTime

        Select Case loMessage.Change
            ' A failed order is closed with no working volume, and its requested values become its
            ' current values, so Current* and New* agree afterwards.
            Case OrderChange.OrderFailed
                moUpdateMessage.Status = OrderStatus.Closed
                moUpdateMessage.WorkingVolume = 0
                moUpdateMessage.CurrentVolume = moUpdateMessage.NewVolume
                moUpdateMessage.CurrentLimitPrice = moUpdateMessage.NewLimitPrice
                moUpdateMessage.CurrentStopPrice = moUpdateMessage.NewStopPrice
                moUpdateMessage.CurrentMaxShow = moUpdateMessage.NewMaxShow
                moUpdateMessage.SubmitTime = loMessage.Time
            ' A failed revision rolls the requested values back to the current ones, so a later
            ' CreateRevise compares against what is actually live.
            Case OrderChange.RevisionFailed
                moUpdateMessage.NewVolume = moUpdateMessage.CurrentVolume
                moUpdateMessage.NewLimitPrice = moUpdateMessage.CurrentLimitPrice
                moUpdateMessage.NewStopPrice = moUpdateMessage.CurrentStopPrice
                moUpdateMessage.NewMaxShow = moUpdateMessage.CurrentMaxShow
            Case Else
        End Select

        ' The Unchanged value means the failure does not alter the pending state, so the stored
        ' value is kept.
        If Not (loMessage.ResponsePending = ResponsePending.Unchanged) Then
            moUpdateMessage.ResponsePending = loMessage.ResponsePending
        End If
        moUpdateMessage.StatusDetail = loMessage.StatusDetail
        moUpdateMessage.Time = loMessage.Time
        moUpdateMessage.ExchangeSvr = loMessage.ExchangeSvr
        moUpdateMessage.AccountSvr = loMessage.AccountSvr
        moUpdateMessage.UserSvr = loMessage.UserSvr
        ' A sequence number of 0 or less is treated as absent and does not overwrite the stored
        ' one.
        If loMessage.SequenceOrder > 0 Then
            moUpdateMessage.SequenceOrder = loMessage.SequenceOrder
        End If
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::ProcessOrderFailed " & poMessage.UniqueID & ", Reason: " & DirectCast(loMessage, MsgOrderUpdateBaseD).StatusDetail, "T4API")
        End If
        ' Failure and status changes raise OrderUpdate with False, unlike the full-update path.
        Call Account.RaiseOrderUpdate(Me, False)
    End Sub

    ''' <summary>
    ''' Handles a status message by copying a broad set of fields into the snapshot; unlike the
    ''' failure path, ResponsePending is always overwritten.
    ''' </summary>
    Friend Sub ProcessOrderStatus(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
        Dim loMessage = DirectCast(poMessage, MsgOrderUpdateStatusD)

        Call CheckPerformance(loMessage.ResponsePending, poMsgPerf)

        moUpdateMessage.Change = loMessage.Change
        moUpdateMessage.ExchangeTime = loMessage.ExchangeTime
        moUpdateMessage.Status = loMessage.Status
        moUpdateMessage.ResponsePending = loMessage.ResponsePending
        moUpdateMessage.StatusDetail = loMessage.StatusDetail
        moUpdateMessage.Time = loMessage.Time
        moUpdateMessage.CurrentVolume = loMessage.CurrentVolume
        moUpdateMessage.CurrentLimitPrice = loMessage.CurrentLimitPrice
        moUpdateMessage.CurrentStopPrice = loMessage.CurrentStopPrice
        moUpdateMessage.PriceType = loMessage.PriceType
        moUpdateMessage.TimeType = loMessage.TimeType
        moUpdateMessage.ExchangeOrderID = loMessage.ExchangeOrderID
        moUpdateMessage.WorkingVolume = loMessage.WorkingVolume
        moUpdateMessage.ExecutingLoginID = loMessage.ExecutingLoginID
        moUpdateMessage.UserID = loMessage.UserID
        moUpdateMessage.UserName = loMessage.UserName
        moUpdateMessage.RoutingUserID = loMessage.RoutingUserID
        moUpdateMessage.RoutingUserName = loMessage.RoutingUserName
        moUpdateMessage.UserAddress = loMessage.UserAddress
        moUpdateMessage.SessionID = loMessage.SessionID
        moUpdateMessage.AppID = loMessage.AppID
        moUpdateMessage.AppName = loMessage.AppName
        moUpdateMessage.ActivationType = loMessage.ActivationType
        ' ActivationDetails has just been replaced, so the cached parsed form is dropped on the
        ' next line.
        moUpdateMessage.ActivationDetails = loMessage.ActivationDetails
        moActivationData = Nothing
        moUpdateMessage.TrailPrice = loMessage.TrailPrice
        moUpdateMessage.FirstExchangeTag = loMessage.FirstExchangeTag
        moUpdateMessage.LastExchangeTag = loMessage.LastExchangeTag
        moUpdateMessage.CurrentMaxShow = loMessage.CurrentMaxShow
        moUpdateMessage.NewVolume = loMessage.NewVolume
        moUpdateMessage.NewLimitPrice = loMessage.NewLimitPrice
        moUpdateMessage.NewStopPrice = loMessage.NewStopPrice
        moUpdateMessage.NewMaxShow = loMessage.NewMaxShow
        moUpdateMessage.ExchangeSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).ExchangeSvr
        moUpdateMessage.AccountSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).AccountSvr
        moUpdateMessage.UserSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).UserSvr
        ' Tag is refreshed here, which is how a change sent by UpdateTag shows up in the Tag
        ' property.
        moUpdateMessage.Tag = loMessage.Tag
        moUpdateMessage.SMPID = loMessage.SMPID
        moUpdateMessage.ExchangeLoginID = loMessage.ExchangeLoginID
        moUpdateMessage.ExchangeLocation = loMessage.ExchangeLocation
        moUpdateMessage.ATSRegulatoryID = loMessage.ATSRegulatoryID
        moUpdateMessage.MaxVolume = loMessage.MaxVolume
        moUpdateMessage.AuthorizedTraderID = loMessage.AuthorizedTraderID
        moUpdateMessage.InstructionExtra = loMessage.InstructionExtra
        moUpdateMessage.AppType = loMessage.AppType
        ' As in the failure path, only a positive sequence number replaces the stored one.
        If loMessage.SequenceOrder > 0 Then
            moUpdateMessage.SequenceOrder = loMessage.SequenceOrder
        End If

        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::ProcessOrderStatus " & poMessage.UniqueID, "T4API")
        End If
        Call Account.RaiseOrderUpdate(Me, False)
    End Sub

    ''' <summary>
    ''' Handles a single fill: status fields are updated, the price type of a triggered order is
    ''' changed, and the trade is appended and raised.
    ''' </summary>
    Friend Sub ProcessOrderTrade(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
        Dim loMessage = DirectCast(poMessage, MsgOrderUpdateTradeD)

        Call CheckPerformance(loMessage.ResponsePending, poMsgPerf)

        moUpdateMessage.Change = loMessage.Change
        moUpdateMessage.ExchangeTime = loMessage.ExchangeTime
        moUpdateMessage.Status = loMessage.Status
        moUpdateMessage.ResponsePending = loMessage.ResponsePending
        moUpdateMessage.StatusDetail = loMessage.StatusDetail
        moUpdateMessage.Time = loMessage.Time

        ' A fill means a stop or trailing order has triggered, so its type is changed to what it
        ' became: StopLimit becomes Limit, StopMarket becomes Market, and TrailMarket becomes
        ' Limit.
        Select Case moUpdateMessage.PriceType
            Case PriceType.StopLimit
                moUpdateMessage.PriceType = PriceType.Limit
            Case PriceType.TrailMarket
                moUpdateMessage.PriceType = PriceType.Limit
                ' For a trailing order the last stop price becomes the limit price, and the stop
                ' is then cleared.
                moUpdateMessage.CurrentLimitPrice = moUpdateMessage.CurrentStopPrice
                moUpdateMessage.CurrentStopPrice = Nothing
            Case PriceType.StopMarket
                moUpdateMessage.PriceType = PriceType.Market
            Case Else
        End Select
        moUpdateMessage.WorkingVolume = loMessage.WorkingVolume
        moUpdateMessage.TotalFillVolume = loMessage.TotalFillVolume
        moUpdateMessage.ExchangeSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).ExchangeSvr
        moUpdateMessage.AccountSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).AccountSvr
        moUpdateMessage.UserSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).UserSvr

        ' This overload always appends, so loTrade is never Nothing here.
        Dim loTrade = Add(loMessage)
        Call Account.RaiseOrderTrade(Me, loTrade, False)

        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::ProcessOrderTrade " & poMessage.UniqueID, "T4API")
        End If
    End Sub

    ''' <summary>
    ''' Handles a single leg fill; only the server name fields of the snapshot change before the leg
    ''' is appended and raised.
    ''' </summary>
    Friend Sub ProcessOrderTradeLeg(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
        Dim loMessage = DirectCast(poMessage, MsgOrderUpdateTradeLegD)
        moUpdateMessage.ExchangeSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).ExchangeSvr
        moUpdateMessage.AccountSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).AccountSvr
        moUpdateMessage.UserSvr = DirectCast(loMessage, MsgOrderUpdateBaseD).UserSvr

        Dim loTradeLeg = AddLeg(loMessage)
        Call Account.RaiseOrderTradeLeg(Me, loTradeLeg, False)

        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Order::ProcessOrderTradeLeg " & poMessage.UniqueID, "T4API")
        End If
    End Sub

    ''' <summary>
    ''' Prepares the snapshot for a new order submission and always returns True; the entry is then
    ''' built from these values by AddSubmissionOrder.
    ''' </summary>
    Friend Function CreateSubmit(poMarket As Market, poAccount As Account, penBuySell As BuySell,
                                 penPriceType As PriceType, penTimeType As TimeType, piVolume As Integer,
                                 poLimitPrice As Decimal?, poStopPrice As Decimal?, psTag As String, poTrailPrice As Decimal?,
                                 penActivationType As ActivationType, poActivationData As ActivationData,
                                 piMaxShow As Integer, poUser As User, piMaxVolume As Integer, pbPrimaryUser As Boolean) As Boolean
        moUpdateMessage.MarketID = poMarket.MarketID
        moUpdateMessage.ExchangeID = poMarket.ExchangeID
        moUpdateMessage.AccountID = poAccount.AccountID
        ' Volume and prices go into the New* fields, the requested values that AddSubmissionOrder
        ' reads.
        moUpdateMessage.NewVolume = piVolume
        moUpdateMessage.NewLimitPrice = Price.FromDecimalN(poLimitPrice)
        moUpdateMessage.NewStopPrice = Price.FromDecimalN(poStopPrice)
        moUpdateMessage.BuySell = penBuySell
        moUpdateMessage.PriceType = penPriceType
        moUpdateMessage.TimeType = penTimeType
        ' OpenClose is set to -1 for every submission made here.
        moUpdateMessage.OpenClose = -1
        moUpdateMessage.Tag = psTag
        ' Marks a creation as outstanding; CheckPerformance uses this to record the submission
        ' time once the reply clears it.
        moUpdateMessage.ResponsePending = ResponsePending.Create
        ' Working volume starts at the full requested volume.
        moUpdateMessage.WorkingVolume = piVolume
        moUpdateMessage.TrailPrice = Price.FromDecimalN(poTrailPrice)
        moUpdateMessage.ActivationType = penActivationType
        ' Activation data is kept both as its invariant string, which is what gets sent, and as
        ' the object itself, so the ActivationData property does not have to parse it again.
        moUpdateMessage.ActivationDetails = API.ActivationData.ToInvariant(poActivationData)
        moActivationData = poActivationData
        moUpdateMessage.NewMaxShow = piMaxShow
        moUpdateMessage.MaxVolume = piMaxVolume

        ' The exchange and clearing fields are reset to empty or default values, and
        ' AddSubmissionOrder later copies them onto the message level of the submission.
        moUpdateMessage.ExchangeLoginID = ""
        moUpdateMessage.ExchangeLocation = ""

        moUpdateMessage.AccountNumber = ""
        moUpdateMessage.CTI = CTI.None
        moUpdateMessage.Origin = Origin.Undefined
        moUpdateMessage.AccountCode = AccountCode.Speculator
        moUpdateMessage.BillingFee = BillingFee.None
        moUpdateMessage.MemberAllocation = ""
        moUpdateMessage.TraderAllocation = ""
        moUpdateMessage.CustomerReference = ""
        moUpdateMessage.CustOrderHandlingInst = CustOrderHandlingInstType.None
        moUpdateMessage.AvgPriceIndicator = AvgPriceIndicatorType.None
        moUpdateMessage.AvgPriceGroupID = ""
        moUpdateMessage.ClearingTradePriceType = ClearingTradePriceType.NoClearingTradePriceType
        moUpdateMessage.OmnibusAccount = ""

        ' An order with any activation type other than None starts as Inactive, which is one of
        ' the two states CreateRevise and CreatePull accept.
        If penActivationType <> ActivationType.None Then
            moUpdateMessage.Status = OrderStatus.Inactive
        End If
        ' The user type is copied to the message level of every submission, revision and pull
        ' message built from this order.
        If pbPrimaryUser Then
            moUpdateMessage.PrimaryUser = PrimaryUserType.Primary
        Else
            moUpdateMessage.PrimaryUser = PrimaryUserType.Secondary
        End If

        If (poUser IsNot Nothing) Then
            moUpdateMessage.UserID = poUser.UserID
            moUpdateMessage.UserName = poUser.Username
        Else
            moUpdateMessage.UserID = ""
            moUpdateMessage.UserName = ""
        End If

        CreateSubmit = True
    End Function

    ''' <summary>
    ''' Revises volume and limit price; the stop price, trail price, activation data and visible
    ''' quantity are kept, the host's master user is used, and the manual indicator is True.
    ''' </summary>
    Public Sub Revise(piVolume As Integer, poLimitPrice As Decimal?)
        ' Each call builds and sends its own one-order batch.
        Dim loBatch As New OrderRevisionBatch(Account.Host)
        Call loBatch.Add(Me, piVolume, poLimitPrice, CurrentStopPrice, TrailPrice, ActivationData, CurrentMaxShow, Account.Host.MasterUser, True)
        Call loBatch.Send()
    End Sub

    ''' <summary>
    ''' Like the overload above, but it also sets the stop price.
    ''' </summary>
    Public Sub Revise(piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?)
        Dim loBatch As New OrderRevisionBatch(Account.Host)
        Call loBatch.Add(Me, piVolume, poLimitPrice, poStopPrice, TrailPrice, ActivationData, CurrentMaxShow, Account.Host.MasterUser, True)
        Call loBatch.Send()
    End Sub

    ''' <summary>
    ''' Gives full control of the revision, including the user and the manual indicator passed to
    ''' the batch.
    ''' </summary>
    Public Sub Revise(piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, poActivationData As ActivationData, piMaxShow As Integer, poUser As User, pbManualOrderIndicator As Boolean)
        Dim loBatch As New OrderRevisionBatch(Account.Host)
        Call loBatch.Add(Me, piVolume, poLimitPrice, poStopPrice, poTrailPrice, poActivationData, piMaxShow, poUser, pbManualOrderIndicator)
        Call loBatch.Send()
    End Sub

    ''' <summary>
    ''' Writes a requested revision into the snapshot and returns True only if at least one value
    ''' differs from the current request.
    ''' </summary>
    Friend Function CreateRevise(piVolume As Integer, poLimitPrice As Decimal?, poStopPrice As Decimal?, poTrailPrice As Decimal?, poActivationData As ActivationData, piMaxShow As Integer, poUser As User) As Boolean
        CreateRevise = False
        ' Revisions are accepted only for orders that are working or inactive.
        If IsWorking OrElse (moUpdateMessage.Status = OrderStatus.Inactive) Then
            ' A revision is not started while any earlier request is still unanswered, so at most
            ' one revision can be pending at a time.
            If Me.ResponsePending = ResponsePending.None Then
                ' Values are compared with the New* requested fields rather than the Current*
                ' fields, so repeating a revision that is already pending changes nothing.
                If moUpdateMessage.NewVolume <> piVolume Then
                    moUpdateMessage.NewVolume = piVolume
                    CreateRevise = True
                End If
                If Not moUpdateMessage.NewLimitPrice.Equals(poLimitPrice) Then
                    moUpdateMessage.NewLimitPrice = Price.FromDecimalN(poLimitPrice)
                    CreateRevise = True
                End If
                If Not moUpdateMessage.NewStopPrice.Equals(poStopPrice) Then
                    moUpdateMessage.NewStopPrice = Price.FromDecimalN(poStopPrice)
                    CreateRevise = True
                End If
                If Not moUpdateMessage.TrailPrice.Equals(poTrailPrice) Then
                    moUpdateMessage.TrailPrice = Price.FromDecimalN(poTrailPrice)
                    CreateRevise = True
                End If
                Dim lsActivationInvariant = API.ActivationData.ToInvariant(poActivationData)
                ' Passing Nothing for activation data keeps the existing data; it is never cleared
                ' here.
                If (poActivationData IsNot Nothing) AndAlso (moUpdateMessage.ActivationDetails <> lsActivationInvariant) Then
                    moUpdateMessage.ActivationDetails = lsActivationInvariant
                    moActivationData = poActivationData
                    CreateRevise = True
                End If

                If moUpdateMessage.NewMaxShow <> piMaxShow Then
                    moUpdateMessage.NewMaxShow = piMaxShow
                    CreateRevise = True
                End If
                ' The user and the Modify pending state are set only when something changed, so a
                ' request with no changes leaves the snapshot as it was.
                If CreateRevise Then
                    If (poUser IsNot Nothing) Then
                        moUpdateMessage.UserID = poUser.UserID
                        moUpdateMessage.UserName = poUser.Username
                    Else
                        moUpdateMessage.UserID = ""
                        moUpdateMessage.UserName = ""
                    End If
                    moUpdateMessage.ResponsePending = ResponsePending.Modify
                Else
                    If goSwitchTrace.TraceInfo Then
                        Trace.WriteLine("Order::CreateRevise No changes made to order: " & moUpdateMessage.UniqueID, "T4API")
                    End If
                End If
            Else
                If goSwitchTrace.TraceInfo Then
                    Trace.WriteLine("Order::CreateRevise Still waiting for response [" & Me.ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "T4API")
                End If
            End If
        Else
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine("Order::CreateRevise Order not working: " & moUpdateMessage.UniqueID, "T4API")
            End If
        End If
    End Function

    ''' <summary>
    ''' Cancels the order on behalf of the host's master user with the manual indicator set.
    ''' </summary>
    Public Sub Pull()
        Pull(Account.Host.MasterUser, True)

    End Sub
    ''' <summary>
    ''' Builds and sends a one-order pull batch for this order.
    ''' </summary>
    Public Sub Pull(poUser As User, pbManualOrderIndicator As Boolean)

        Dim loBatch As New OrderPullBatch(Account.Host)
        loBatch.Add(Me, poUser, pbManualOrderIndicator)
        loBatch.Send()
    End Sub

    ''' <summary>
    ''' Marks the order for cancellation and returns True when it is working or inactive and the
    ''' pull may go ahead.
    ''' </summary>
    Friend Function CreatePull(poUser As User) As Boolean
        CreatePull = False
        If IsWorking OrElse moUpdateMessage.Status = OrderStatus.Inactive Then
            ' A pull is also allowed while a response is pending if the last update time is more
            ' than one second behind the remote clock: with update time T and remote time T+1.5s,
            ' the cut-off is T+0.5s, which is later than T, so the pull proceeds.
            If (Me.ResponsePending = ResponsePending.None) OrElse (Time < Account.Host.RemoteTime.AddSeconds(-1)) Then
                ' A cancel is expressed as a requested volume of 0.
                moUpdateMessage.NewVolume = 0
                If (poUser IsNot Nothing) Then
                    moUpdateMessage.UserID = poUser.UserID
                    moUpdateMessage.UserName = poUser.Username
                Else
                    moUpdateMessage.UserID = ""
                    moUpdateMessage.UserName = ""
                End If
                CreatePull = True
                moUpdateMessage.ResponsePending = ResponsePending.Cancel
            Else
                If goSwitchTrace.TraceInfo Then
                    Trace.WriteLine("Order::CreatePull Still waiting for response [" & Me.ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "T4API")
                End If
            End If
        Else
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine("Order::CreatePull Order not working: " & moUpdateMessage.UniqueID, "T4API")
            End If
        End If
    End Function

    ''' <summary>
    ''' Sends a tag change only when it differs from the stored tag; the stored tag is not changed
    ''' here, so Tag keeps its old value until a status message brings the new one.
    ''' </summary>
    Public Sub UpdateTag(psTag As String)
        If psTag <> moUpdateMessage.Tag Then
            Dim loMessage As New MsgOrderTag
            loMessage.UniqueID = moUpdateMessage.UniqueID
            loMessage.AccountID = moUpdateMessage.AccountID
            loMessage.MarketID = moUpdateMessage.MarketID
            loMessage.ExchangeID = moUpdateMessage.ExchangeID
            loMessage.Tag = psTag
            Account.Host.SendMessage(loMessage, False)
        End If
    End Sub

    ''' <summary>
    ''' Appends this order to a submission message and returns the new entry; the default of -1
    ''' keeps the stored activation type, and any other value is written into the snapshot first.
    ''' </summary>
    Friend Function AddSubmissionOrder(poMessage As MsgOrderSubmission2, Optional penActivation As ActivationType = -1) As MsgOrderSubmission2.Order
        Dim loOrder = poMessage.Add

        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag
        loOrder.BuySell = moUpdateMessage.BuySell
        loOrder.LimitPrice = moUpdateMessage.NewLimitPrice
        loOrder.PriceType = moUpdateMessage.PriceType
        loOrder.StopPrice = moUpdateMessage.NewStopPrice
        loOrder.TimeType = moUpdateMessage.TimeType
        loOrder.Volume = moUpdateMessage.NewVolume
        loOrder.OpenClose = moUpdateMessage.OpenClose
        loOrder.TrailPrice = moUpdateMessage.TrailPrice
        If penActivation <> -1 Then
            moUpdateMessage.ActivationType = penActivation
        End If
        loOrder.ActivationType = moUpdateMessage.ActivationType
        loOrder.ActivationDetails = moUpdateMessage.ActivationDetails
        loOrder.MaxShow = moUpdateMessage.NewMaxShow
        loOrder.MaxVolume = moUpdateMessage.MaxVolume

        ' These fields belong to the message level and are written by every call, so when several
        ' orders share one message, the last order added decides them.
        poMessage.AccountNumber = moUpdateMessage.AccountNumber
        poMessage.CTI = moUpdateMessage.CTI
        poMessage.Origin = moUpdateMessage.Origin
        poMessage.AccountCode = moUpdateMessage.AccountCode
        poMessage.BillingFee = moUpdateMessage.BillingFee
        poMessage.MemberAllocation = moUpdateMessage.MemberAllocation
        poMessage.TraderAllocation = moUpdateMessage.TraderAllocation
        poMessage.CustomerReference = moUpdateMessage.CustomerReference
        poMessage.CustOrderHandlingInst = moUpdateMessage.CustOrderHandlingInst
        poMessage.AvgPriceIndicator = moUpdateMessage.AvgPriceIndicator
        poMessage.AvgPriceGroupID = moUpdateMessage.AvgPriceGroupID
        poMessage.ClearingTradePriceType = moUpdateMessage.ClearingTradePriceType
        poMessage.OmnibusAccount = moUpdateMessage.OmnibusAccount
        poMessage.ExchangeLoginID = moUpdateMessage.ExchangeLoginID
        poMessage.ExchangeLocation = moUpdateMessage.ExchangeLocation
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName

        ' The timer starts once the entry is built, and CheckPerformance stops it when the
        ' creation reply arrives.
        moPerformanceTimer = New PerformanceTimer(True)
        AddSubmissionOrder = loOrder
    End Function

    ''' <summary>
    ''' Appends this order's requested values to a revision message and marks which of them differ
    ''' from the current ones.
    ''' </summary>
    Friend Function AddRevisionOrder(poMessage As MsgOrderRevision2) As MsgOrderRevision2.Order
        Dim loOrder = poMessage.Add

        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag
        loOrder.LimitPrice = moUpdateMessage.NewLimitPrice
        loOrder.StopPrice = moUpdateMessage.NewStopPrice
        loOrder.Volume = moUpdateMessage.NewVolume
        loOrder.TrailPrice = moUpdateMessage.TrailPrice
        loOrder.MaxShow = moUpdateMessage.NewMaxShow
        loOrder.MaxVolume = moUpdateMessage.MaxVolume

        ' RevisionType is a bit mask: 1 for volume, 2 for limit price, 4 for stop price; changing
        ' volume and stop price gives 1 Or 4 = 5.
        loOrder.RevisionType = 0
        If moUpdateMessage.NewVolume <> moUpdateMessage.CurrentVolume Then
            loOrder.RevisionType = loOrder.RevisionType Or 1
        End If
        If Not moUpdateMessage.NewLimitPrice.Equals(moUpdateMessage.CurrentLimitPrice) Then
            loOrder.RevisionType = loOrder.RevisionType Or 2
        End If
        If Not moUpdateMessage.NewStopPrice.Equals(moUpdateMessage.CurrentStopPrice) Then
            loOrder.RevisionType = loOrder.RevisionType Or 4
        End If

        loOrder.ActivationDetails = moUpdateMessage.ActivationDetails

        ' Revision messages always send empty exchange login and location, unlike submissions,
        ' which copy them from the snapshot.
        poMessage.ExchangeLoginID = ""
        poMessage.ExchangeLocation = ""
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName

        AddRevisionOrder = loOrder
    End Function
    ''' <summary>
    ''' Appends this order's identifiers to a pull message; the volume of 0 set by CreatePull is not
    ''' copied into it.
    ''' </summary>
    Friend Function AddPullOrder(poMessage As MsgOrderPull2) As MsgOrderPull2.Order
        Dim loOrder = poMessage.Add

        loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
        loOrder.UniqueID = moUpdateMessage.UniqueID
        loOrder.Tag = moUpdateMessage.Tag

        poMessage.ExchangeLoginID = ""
        poMessage.ExchangeLocation = ""
        poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
        poMessage.UserID = moUpdateMessage.UserID
        poMessage.UserName = moUpdateMessage.UserName

        AddPullOrder = loOrder
    End Function
    ''' <summary>
    ''' Only the Working status counts here; Inactive orders are not working, even though they can
    ''' still be revised or pulled.
    ''' </summary>
    Public ReadOnly Property IsWorking() As Boolean
        Get
            Return moUpdateMessage.Status = OrderStatus.Working
        End Get
    End Property

    Public ReadOnly Property UniqueID As String
        Get
            UniqueID = moUpdateMessage.UniqueID
        End Get
    End Property

    Public ReadOnly Property ExchangeOrderID() As String
        Get
            Return moUpdateMessage.ExchangeOrderID
        End Get
    End Property

    Public ReadOnly Property SubmitTime() As Date
        Get
            Return moUpdateMessage.SubmitTime
        End Get
    End Property

    Public ReadOnly Property Time() As Date
        Get
            Return moUpdateMessage.Time
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return moUpdateMessage.TradeDate
        End Get
    End Property

    Public ReadOnly Property UserID As String
        Get
            Return moUpdateMessage.UserID
        End Get
    End Property
    Public ReadOnly Property Username As String
        Get
            Return moUpdateMessage.UserName
        End Get
    End Property
    Public ReadOnly Property RoutingUserID() As String
        Get
            Return moUpdateMessage.RoutingUserID
        End Get
    End Property

    Public ReadOnly Property RoutingUsername() As String
        Get
            Return moUpdateMessage.RoutingUserName
        End Get
    End Property

    Public ReadOnly Property UserAddress As String
        Get
            Return moUpdateMessage.UserAddress
        End Get
    End Property

    Public ReadOnly Property BuySell() As BuySell
        Get
            Return moUpdateMessage.BuySell
        End Get
    End Property
    Public ReadOnly Property TimeType() As TimeType
        Get
            Return moUpdateMessage.TimeType
        End Get
    End Property
    Public ReadOnly Property PriceType() As PriceType
        Get
            Return moUpdateMessage.PriceType
        End Get
    End Property
    Public ReadOnly Property CurrentVolume() As Integer
        Get
            Return moUpdateMessage.CurrentVolume
        End Get
    End Property

    ''' <summary>
    ''' The stored Price value is converted to Decimal, and a missing price stays Nothing; the other
    ''' price properties do the same.
    ''' </summary>
    Public ReadOnly Property CurrentLimitPrice() As Decimal?
        Get
            Dim ldPrice As Price?
            ldPrice = moUpdateMessage.CurrentLimitPrice
            If ldPrice Is Nothing Then
                Return Nothing
            Else
                Return ldPrice.Value
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentStopPrice() As Decimal?
        Get
            Dim ldPrice As Price?
            ldPrice = moUpdateMessage.CurrentStopPrice
            If ldPrice Is Nothing Then
                Return Nothing
            Else
                Return ldPrice.Value
            End If
        End Get
    End Property

    Public ReadOnly Property NewVolume() As Integer
        Get
            Return moUpdateMessage.NewVolume
        End Get
    End Property

    Public ReadOnly Property NewLimitPrice() As Decimal?
        Get
            Dim ldPrice As Price?
            ldPrice = moUpdateMessage.NewLimitPrice
            If ldPrice Is Nothing Then
                Return Nothing
            Else
                Return ldPrice.Value
            End If
        End Get
    End Property

    Public ReadOnly Property NewStopPrice() As Decimal?
        Get
            Dim ldPrice As Price?
            ldPrice = moUpdateMessage.NewStopPrice
            If ldPrice Is Nothing Then
                Return Nothing
            Else
                Return ldPrice.Value
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reports the request still awaiting a reply; CreateRevise and CreatePull check it to stop
    ''' requests from overlapping.
    ''' </summary>
    Public ReadOnly Property ResponsePending() As ResponsePending
        Get
            Return moUpdateMessage.ResponsePending
        End Get
    End Property
    Public ReadOnly Property Status() As OrderStatus
        Get
            Return moUpdateMessage.Status
        End Get
    End Property

    Public ReadOnly Property StatusDetail() As String
        Get
            Return moUpdateMessage.StatusDetail
        End Get
    End Property
    Public ReadOnly Property OpenClose() As OpenClose
        Get
            Return moUpdateMessage.OpenClose
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            Return moUpdateMessage.AccountNumber
        End Get
    End Property

    Public ReadOnly Property CTI() As CTI
        Get
            Return moUpdateMessage.CTI
        End Get
    End Property

    Public ReadOnly Property Origin() As Origin
        Get
            Return moUpdateMessage.Origin
        End Get
    End Property

    Public ReadOnly Property AccountCode() As AccountCode
        Get
            Return moUpdateMessage.AccountCode
        End Get
    End Property

    Public ReadOnly Property MemberAllocation() As String
        Get
            Return moUpdateMessage.MemberAllocation
        End Get
    End Property

    Public ReadOnly Property TraderAllocation() As String
        Get
            Return moUpdateMessage.TraderAllocation
        End Get
    End Property

    Public ReadOnly Property CustomerReference() As String
        Get
            Return moUpdateMessage.CustomerReference
        End Get
    End Property
    Public ReadOnly Property CustOrderHandlingInst() As CustOrderHandlingInstType
        Get
            Return moUpdateMessage.CustOrderHandlingInst
        End Get
    End Property
    Public ReadOnly Property AvgPriceIndicator() As AvgPriceIndicatorType
        Get
            Return moUpdateMessage.AvgPriceIndicator
        End Get
    End Property
    Public ReadOnly Property AvgPriceGroupID() As String
        Get
            Return moUpdateMessage.AvgPriceGroupID
        End Get
    End Property
    Public ReadOnly Property ClearingTradePriceType() As ClearingTradePriceType
        Get
            Return moUpdateMessage.ClearingTradePriceType
        End Get
    End Property
    Public ReadOnly Property BillingFee As BillingFee
        Get
            Return moUpdateMessage.BillingFee
        End Get
    End Property

    Public ReadOnly Property OmnibusAccount() As String
        Get
            Return moUpdateMessage.OmnibusAccount
        End Get
    End Property
    Public ReadOnly Property Tag() As String
        Get
            Return moUpdateMessage.Tag
        End Get
    End Property

    Public ReadOnly Property TotalFillVolume() As Integer
        Get
            Return moUpdateMessage.TotalFillVolume
        End Get
    End Property

    Public ReadOnly Property WorkingVolume() As Integer
        Get
            Return moUpdateMessage.WorkingVolume
        End Get
    End Property

    Public ReadOnly Property ExchangeTime() As Date
        Get
            Return moUpdateMessage.ExchangeTime
        End Get
    End Property

    Public ReadOnly Property Change() As OrderChange
        Get
            Return moUpdateMessage.Change
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moUpdateMessage.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ExchangeLoginID() As String
        Get
            Return moUpdateMessage.ExchangeLoginID
        End Get

    End Property
    Public ReadOnly Property ExchangeLocation() As String
        Get
            Return moUpdateMessage.ExchangeLocation
        End Get
    End Property
    Public ReadOnly Property ExecutingLoginID() As String
        Get
            Return moUpdateMessage.ExecutingLoginID
        End Get
    End Property

    Public ReadOnly Property TrailPrice() As Decimal?
        Get
            Dim ldPrice As Price?
            ldPrice = moUpdateMessage.TrailPrice
            If ldPrice Is Nothing Then
                Return Nothing
            Else
                Return ldPrice.Value
            End If
        End Get
    End Property
    Public ReadOnly Property OrderLink As OrderLink
        Get
            Return moUpdateMessage.OrderLink
        End Get
    End Property
    Public ReadOnly Property OrdersLinked As String
        Get
            Return moUpdateMessage.OrdersLinked
        End Get
    End Property
    Public ReadOnly Property SessionID() As String
        Get
            Return moUpdateMessage.SessionID
        End Get
    End Property
    Public ReadOnly Property AppID() As String
        Get
            Return moUpdateMessage.AppID
        End Get
    End Property
    Public ReadOnly Property AppName() As String
        Get
            Return moUpdateMessage.AppName
        End Get
    End Property
    Public ReadOnly Property ExchangeSvr As String
        Get
            Return DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).ExchangeSvr
        End Get
    End Property
    Public ReadOnly Property AccountSvr As String
        Get
            Return DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).AccountSvr
        End Get
    End Property

    Public ReadOnly Property UserSvr As String
        Get
            Return DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).UserSvr
        End Get
    End Property
    Public ReadOnly Property ActivationType As ActivationType
        Get
            Return moUpdateMessage.ActivationType
        End Get
    End Property

    ''' <summary>
    ''' The activation data is parsed from the stored invariant string on first access and cached;
    ''' for activation types None and Manual nothing is parsed, and Nothing is returned unless an
    ''' object was stored directly.
    ''' </summary>
    Public ReadOnly Property ActivationData() As ActivationData
        Get
            If (moActivationData Is Nothing) Then
                Select Case moUpdateMessage.ActivationType
                    Case ActivationType.None, ActivationType.Manual
                    Case Else
                        moActivationData = API.ActivationData.FromInvariant(moUpdateMessage.ActivationDetails)
                End Select
            End If
            Return moActivationData
        End Get
    End Property

    Public ReadOnly Property SubmissionSpeed() As Speed
        Get
            Return moSubmissionSpeed
        End Get
    End Property

    ''' <summary>
    ''' For exchange IDs whose part before the first underscore, in upper case, is CME, DVCME, L or
    ''' DVL, the first exchange tag is parsed as an integer and passed to ByteUtil.ToBase36; other
    ''' exchanges return the exchange order ID.
    ''' </summary>
    Public ReadOnly Property ExchangeOrderRef As String
        Get
            Select Case UCase(Split(Market.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Dim liTag As Integer = 0
                    ' If the tag cannot be parsed, TryParse leaves liTag at 0 and that value is
                    ' converted.
                    Integer.TryParse(DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).FirstExchangeTag, liTag)
                    Return ByteUtil.ToBase36(liTag)
                Case Else
                    Return moUpdateMessage.ExchangeOrderID
            End Select
        End Get
    End Property

    Public ReadOnly Property CurrentMaxShow() As Integer
        Get
            Return moUpdateMessage.CurrentMaxShow
        End Get
    End Property

    Public ReadOnly Property NewMaxShow() As Integer
        Get
            Return moUpdateMessage.NewMaxShow
        End Get
    End Property

    Public ReadOnly Property MaxVolume() As Integer
        Get
            Return moUpdateMessage.MaxVolume
        End Get
    End Property
    Public ReadOnly Property PrimaryUser() As PrimaryUserType
        Get
            Return moUpdateMessage.PrimaryUser
        End Get
    End Property
    ''' <summary>
    ''' Raises an order update only when the value actually changes, so setting the same value again
    ''' causes no event.
    ''' </summary>
    Public Property Checked As Integer
        Get
            Return miChecked
        End Get
        Set(value As Integer)
            If value <> miChecked Then
                miChecked = value
                Call Account.RaiseOrderUpdate(Me, False)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Uses the same exchange test and integer conversion as ExchangeOrderRef; for other exchanges
    ''' the stored tag is returned unchanged.
    ''' </summary>
    Public ReadOnly Property FirstExchangeTag As String
        Get
            Select Case UCase(Split(Market.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Dim liTag As Integer = 0
                    Integer.TryParse(DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).FirstExchangeTag, liTag)
                    Return ByteUtil.ToBase36(liTag)
                Case Else
                    Return DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).FirstExchangeTag
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Same conversion as FirstExchangeTag, applied to the last exchange tag.
    ''' </summary>
    Public ReadOnly Property LastExchangeTag As String
        Get
            Select Case UCase(Split(Market.ExchangeID, "_")(0))
                Case "CME", "DVCME", "L", "DVL"
                    Dim liTag As Integer = 0
                    Integer.TryParse(DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).LastExchangeTag, liTag)
                    Return ByteUtil.ToBase36(liTag)
                Case Else
                    Return DirectCast(moUpdateMessage, MsgOrderUpdateBaseD).LastExchangeTag
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The request is handed to the host's account collection, which receives the callback.
    ''' </summary>
    Public Sub GetHistory(poCallback As OnHistoryComplete)
        Account.Host.Accounts.GetHistory(Me, poCallback)
    End Sub

    ''' <summary>
    ''' Holds the four round-trip durations of a submission and whether all four are known.
    ''' </summary>
    Public Class Speed

        Private mbComplete As Boolean = False
        Private miAPI As Integer = 0
        Private miUserHandler As Integer = 0
        Private miAccountHandler As Integer = 0
        Private miExchangeHandler As Integer = 0

        ''' <summary>
        ''' Copies each duration that differs from the stored one and returns True only if something
        ''' changed and all four are now nonzero; with API at 12 and an incoming user-handler
        ''' duration of 0, the result is False.
        ''' </summary>
        Friend Function Update(poMessage As MsgOrderPerformance3, poUpdate As MsgOrderPerformance3.Order) As Boolean
            Dim lbUpdated = False
            If miAPI <> poUpdate.APIDuration Then
                miAPI = poUpdate.APIDuration
                lbUpdated = True
            End If
            If miUserHandler <> poUpdate.UHDuration Then
                miUserHandler = poUpdate.UHDuration
                lbUpdated = True
            End If
            If miAccountHandler <> poUpdate.AHDuration Then
                miAccountHandler = poUpdate.AHDuration
                lbUpdated = True
            End If
            If miExchangeHandler <> poUpdate.EHDuration Then
                miExchangeHandler = poUpdate.EHDuration
                lbUpdated = True
            End If
            ' A duration of 0 is read as not yet reported, so any zero keeps the record
            ' incomplete.
            mbComplete = (miAPI <> 0) AndAlso (miUserHandler <> 0) AndAlso (miAccountHandler <> 0) AndAlso (miExchangeHandler <> 0)
            Return lbUpdated AndAlso mbComplete
        End Function
        ''' <summary>
        ''' Sets only the API duration from the local timer; it recomputes Complete but reports no
        ''' change.
        ''' </summary>
        Friend Sub Update(piAPIDuration As Integer)
            miAPI = piAPIDuration
            mbComplete = (miAPI <> 0) AndAlso (miUserHandler <> 0) AndAlso (miAccountHandler <> 0) AndAlso (miExchangeHandler <> 0)
        End Sub

        Public ReadOnly Property APIRoundTrip As Integer
            Get
                Return miAPI
            End Get
        End Property
        Public ReadOnly Property UserHandlerRoundTrip As Integer
            Get
                Return miUserHandler
            End Get
        End Property
        Public ReadOnly Property AccountHandlerRoundTrip As Integer
            Get
                Return miAccountHandler
            End Get
        End Property
        Public ReadOnly Property ExchangeHandlerRoundTrip As Integer
            Get
                Return miExchangeHandler
            End Get
        End Property

        Public ReadOnly Property Complete As Boolean
            Get
                Return mbComplete
            End Get
        End Property

    End Class
End Class
