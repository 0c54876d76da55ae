' Keeps one trading account's details, its latest update message, its positions and its orders,
' and turns incoming server messages into public events. The Friend Process methods store each
' message, and most of them raise events only while the account is complete, which runs from
' ProcessAccountComplete until a Disabled or NotAccessible update, an unsubscribe, a disconnect or
' a resubscribe. Subscribe queues completion callbacks and sends one subscribe request. The queued
' callbacks run once the account completes. When UPL is enabled, unrealised P/L is summed from the
' positions and warning percentages are recomputed, and an AccountUpdate is raised when any of
' them change. A disconnect marks the account Disabled, and InitialiseConnectionData sends the
' subscription again.
Imports T4.Messages
Imports System.Collections.Concurrent

Public Class Account

    ''' <summary>
    ''' Handler for Account Details message. Account details are received immediately prior to the start of an account update. Thus,
    ''' there is no requirement for subscribing to this event.
    ''' </summary>
    Public Event AccountDetails(ByVal e As AccountDetailsEventArgs)
    ''' <summary>
    ''' Exceptions thrown by subscriber handlers are caught and traced, so a faulty handler cannot
    ''' stop the Process method that raised the event. The other Raise methods below do the same.
    ''' </summary>
    Friend Sub RaiseAccountDetails()
        Try
            RaiseEvent AccountDetails(New AccountDetailsEventArgs(Me))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseAccountDetails Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Handler to receive account updates. An account update is received for complete subscriptions and sends the entire knowable state of the account at the time
    ''' of subscription i.e. account status, P/L and balance for all currencies owned by the account.
    ''' In addition, for direct market access accounts, credit and margin use information will be sent, as well as the state of market positions
    ''' at the time of subscription, and live working orders.
    ''' </summary>
    Public Event AccountUpdate(ByVal e As AccountUpdateEventArgs)
    Friend Sub RaiseAccountUpdate()
        Try
            RaiseEvent AccountUpdate(New AccountUpdateEventArgs(Me))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseAccountUpdate Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    Public Event AccountNotify(ByVal e As AccountNotifyEventArgs)
    ''' <summary>
    ''' The text and importance flag come unchanged from the notify message. ProcessAccountNotify
    ''' raises this even when the account is not complete.
    ''' </summary>
    Friend Sub RaiseAccountNotify(ByVal psText As String, ByVal pbImportant As Boolean)
        Try
            RaiseEvent AccountNotify(New AccountNotifyEventArgs(Me, psText, pbImportant))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseAccountNotify Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Handler to receive updates to positions in the market.
    ''' </summary>
    Public Event PositionUpdate(ByVal e As PositionUpdateEventArgs)
    ''' <summary>
    ''' When UPL is enabled, the account totals are recalculated first. If they changed,
    ''' AccountUpdate fires before PositionUpdate, so PositionUpdate handlers already see UPL, PL
    ''' and the warnings including this position.
    ''' </summary>
    Friend Sub RaisePositionUpdate(ByVal poPosition As Position)
        If mbEnableUPL Then
            If CalculateUPL() Then
                RaiseAccountUpdate()
            End If
        End If
        Try
            RaiseEvent PositionUpdate(New PositionUpdateEventArgs(Me, poPosition))
        Catch ex As Exception
            Trace.WriteLine("Account::RaisePositionUpdate Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Handler to receive order updates.
    ''' </summary>
    Public Event OrderUpdate(ByVal e As OrderUpdateEventArgs)
    ''' <summary>
    ''' This overload reports a single order. pbPossibleResend is passed through to the event args
    ''' as given.
    ''' </summary>
    Friend Sub RaiseOrderUpdate(poOrder As Order, pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderUpdate(New OrderUpdateEventArgs(Me, pbPossibleResend, poOrder))
        Catch ex As Exception
            Tracing.ErrorTrace("Account::RaiseOrderAddedOrUpdated Error in user event handler: {0}", ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' This list overload does not check for an empty list. ProcessOrderUpdate only calls it when
    ''' the list has entries, and passes the message's Historical flag as pbPossibleResend.
    ''' </summary>
    Friend Sub RaiseOrderUpdate(poOrders As List(Of Order), pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderUpdate(New OrderUpdateEventArgs(Me, pbPossibleResend, poOrders))
        Catch ex As Exception
            Tracing.ErrorTrace("Account::RaiseOrderAddedOrUpdated Error in user event handler: {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Handler to receive notice that orders have been removed from the normal list of orders
    ''' </summary>
    Public Event OrderRemoved(ByVal e As OrderRemovedEventArgs)
    Friend Sub RaiseOrderRemoved(ByVal poOrders As List(Of Order))
        Try
            RaiseEvent OrderRemoved(New OrderRemovedEventArgs(Me, poOrders))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseOrderRemoved Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Handler to receive updates when a market fill is received for an order. One fill is sent for each market the order is successfully working in.
    ''' </summary>
    Public Event OrderTrade(ByVal e As OrderTradeEventArgs)
    Friend Sub RaiseOrderTrade(poOrder As Order, poTrade As Trade, pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderTrade(New OrderTradeEventArgs(Me, pbPossibleResend, poOrder, poTrade))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseOrderFill Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' An empty trade list raises nothing.
    ''' </summary>
    Friend Sub RaiseOrderTrade(poOrder As Order, poTrades As List(Of Trade), pbPossibleResend As Boolean)
        If poTrades.Count > 0 Then
            Try
                RaiseEvent OrderTrade(New OrderTradeEventArgs(Me, pbPossibleResend, poOrder, poTrades))
            Catch ex As Exception
                Trace.WriteLine("Account::RaiseOrderFill Error in user event handler: " & ex.ToString, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handler to receive updates when a leg fill is received for an order
    ''' </summary>
    Public Event OrderTradeLeg(ByVal e As OrderTradeLegEventArgs)
    Friend Sub RaiseOrderTradeLeg(poOrder As Order, poTradeLeg As TradeLeg, pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderTradeLeg(New OrderTradeLegEventArgs(Me, pbPossibleResend, poOrder, poTradeLeg))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseOrderFillLeg Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' As with trades, an empty leg list raises no event.
    ''' </summary>
    Friend Sub RaiseOrderTradeLeg(poOrder As Order, poTradeLegs As List(Of TradeLeg), pbPossibleResend As Boolean)
        If poTradeLegs.Count > 0 Then
            Try
                RaiseEvent OrderTradeLeg(New OrderTradeLegEventArgs(Me, pbPossibleResend, poOrder, poTradeLegs))
            Catch ex As Exception
                Trace.WriteLine("Account::RaiseOrderFillLeg Error in user event handler: " & ex.ToString, "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handler for order updates which contain only statistical information for inclusion in trade reports.
    ''' </summary>
    Public Event OrderPerformance(ByVal e As OrderPerformanceEventArgs)
    Friend Sub RaiseOrderPerformance(poOrder As Order, pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderPerformance(New OrderPerformanceEventArgs(Me, pbPossibleResend, poOrder))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseOrderPerformance Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' ProcessOrderPerformance always calls this with pbPossibleResend False.
    ''' </summary>
    Friend Sub RaiseOrderPerformance(poOrders As List(Of Order), pbPossibleResend As Boolean)
        Try
            RaiseEvent OrderPerformance(New OrderPerformanceEventArgs(Me, pbPossibleResend, poOrders))
        Catch ex As Exception
            Trace.WriteLine("Account::RaiseOrderPerformance Error in user event handler: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Holds the static account details. The constructor seeds it with identity fields only, and
    ''' ProcessAccountDetails replaces it whole. Most property getters read from it.
    ''' </summary>
    Private moAccountMessage As New MsgAccountDetails()
    ''' <summary>
    ''' Holds the latest account update. It starts as an empty message so Status, Balance and the
    ''' P/L getters work before the first update arrives. DeInitialiseConnectionData overwrites its
    ''' Status.
    ''' </summary>
    Private moUpdateMessage As New MsgAccountUpdate2()
    Private mbSubscribed As Boolean = False

    ''' <summary>
    ''' List of positions in the account. The list provides the ability to obtain the position for a given market ID.
    ''' </summary>
    Public ReadOnly Positions As New PositionList(Me)

    ''' <summary>
    ''' List of orders. Orders are maintained for the trading day and removed when the trade date changes.
    ''' </summary>
    Public ReadOnly Orders As OrderList = New OrderList()
    Public ReadOnly Host As Host
    ''' <summary>
    ''' Gates most events. It is set by ProcessAccountComplete. It is cleared by Subscribe,
    ''' Unsubscribe, a Disabled or NotAccessible update, a resubscribe and
    ''' DeInitialiseConnectionData.
    ''' </summary>
    Private mbComplete As Boolean = False
    ''' <summary>
    ''' Highest order Time in ticks seen in ProcessOrderUpdate. It is sent with every subscribe
    ''' request through LastUpdate.
    ''' </summary>
    Private mlLastUpdate As Long = 0
    ''' <summary>
    ''' Taken from the Subscribe call that actually subscribes and cleared by Unsubscribe. While
    ''' false, mdecUPL and mdecUPLT are not recalculated and keep their last values, zero at start.
    ''' </summary>
    Private mbEnableUPL As Boolean = False
    ''' <summary>
    ''' Account-level unrealised P/L summed from each position's UPLUSD by CalculateUPL. mdecUPLT is
    ''' the same sum over UPLTUSD.
    ''' </summary>
    Private mdecUPL As Decimal
    Private mdecUPLT As Decimal
    ''' <summary>
    ''' The three warning percentages are written only by CalcWarning and exposed through the
    ''' Warning properties.
    ''' </summary>
    Private miWarningPL As Integer
    Private miWarningLossLimit As Integer
    Private miWarningMargin As Integer
    ''' <summary>
    ''' A concurrent queue, so Subscribe can enqueue from any thread while RaiseAccountCallbacks
    ''' drains it. Each callback is dequeued and run once.
    ''' </summary>
    Private moCallbacks As New ConcurrentQueue(Of Callback)

    ''' <summary>
    ''' Only the ID, number and names are set here. Limits, margins and flags stay at the message
    ''' defaults until ProcessAccountDetails supplies a full details message.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal psAccountID As String, ByVal psAccount As String, Optional ByVal psAccountName As String = "", Optional ByVal psDisplayName As String = "")
        Me.Host = poHost
        moAccountMessage.AccountID = psAccountID
        moAccountMessage.Account = psAccount
        moAccountMessage.AccountName = psAccountName
        moAccountMessage.DisplayName = psDisplayName
    End Sub

    ''' <summary>
    ''' mbComplete is set before the callbacks run. Callbacks therefore see Complete as True, and
    ''' any Subscribe they make runs its callback at once. UPL is calculated here, but its result is
    ''' ignored, so completion itself raises no AccountUpdate.
    ''' </summary>
    Friend Sub ProcessAccountComplete()
        mbComplete = True
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Account::ProcessAccountComplete [" & moAccountMessage.Account & "] raising Events", "T4API")
        End If

        If mbEnableUPL Then
            CalculateUPL()
        End If

        RaiseAccountCallbacks()
    End Sub


    ''' <summary>
    ''' Before completion the details are only stored. Once complete, AccountDetails fires, and the
    ''' resubscribe and UPL checks follow.
    ''' </summary>
    Friend Sub ProcessAccountDetails(ByVal poMessage As MsgAccountDetails)
        moAccountMessage = poMessage
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("Account::ProcessAccountDetails Account: " + moAccountMessage.Account + ", " + moAccountMessage.AccountID, "T4API")
        End If

        If mbComplete Then
            RaiseAccountDetails()

            ' Fresh details while the last status is NotAccessible and the account is still
            ' subscribed trigger a new subscribe request. mbComplete is cleared first, so events
            ' are held back until the next ProcessAccountComplete.
            If moUpdateMessage.Status = AccountStatus.NotAccessible AndAlso Subscribed Then
                If goSwitchTrace.TraceInfo Then
                    Trace.WriteLine(String.Format("Account::ProcessAccountDetails Resubscribing to [{0}], EnableUPL: {1} due to Status=NotAccessible and received AccountDetails", moAccountMessage.AccountID, mbEnableUPL), "T4API")
                End If
                mbComplete = False
                SubscribeImp()
            End If

            ' Passing True makes each position recompute its own UPL before the totals are summed.
            ' AccountUpdate is raised only if the totals or a warning percentage changed.
            If mbEnableUPL AndAlso CalculateUPL(True) Then
                RaiseAccountUpdate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once complete, AccountUpdate is raised for every update whether or not UPL changed, so
    ''' CalculateUPL's result is not needed here.
    ''' </summary>
    Friend Sub ProcessAccountUpdate(ByVal poMessage As MsgAccountUpdate2)
        moUpdateMessage = poMessage
        If mbComplete Then
            If mbEnableUPL Then
                CalculateUPL()
            End If
            RaiseAccountUpdate()
            ' The event fires before mbComplete is cleared, so handlers still see Complete as True
            ' along with the new Disabled or NotAccessible status. Later events are suppressed
            ' until ProcessAccountComplete runs again.
            Select Case moUpdateMessage.Status
                Case AccountStatus.Disabled, AccountStatus.NotAccessible
                    mbComplete = False
            End Select
        End If
    End Sub

    Friend Sub ProcessAccountNotify(poMessage As MsgAccountNotify)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine(String.Format("Account::ProcessAccountNotify [{0}] Text: {1}", moAccountMessage.Account, poMessage.Text), "T4API")
        End If
        RaiseAccountNotify(poMessage.Text, poMessage.Important)
    End Sub

    Friend Sub ProcessAccountPosition(ByVal poMessage As MsgAccountPosition2)
        ' The position is looked up by the message's MarketID, and the completion flag is handed
        ' on with the message.
        Me.Positions(poMessage.MarketID).ProcessPosition(poMessage, mbComplete)
    End Sub

    ''' <summary>
    ''' Applies one message that carries a list of order entries for a single market. Known orders
    ''' are updated according to each entry's type. Unknown orders are created only from full
    ''' OrderUpdateD entries, and other entries for unknown IDs are traced and skipped. Each order
    ''' may add requests to the shared performance message, which is sent with a delay afterwards
    ''' when it is not empty.
    ''' </summary>
    Friend Function ProcessOrderUpdate(ByVal poMessage As MsgOrderUpdateMultiD) As Long
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order updates: {0}", poMessage.ToXML), "T4API")
        End If

        Dim llMaxTime As Long
        Dim loOrderList As New List(Of Order)                                           ' List of orders being processed

        Dim loPerformanceMessage = New MsgOrderPerformance3()                           ' Message used to relay requests for additional performance data
        loPerformanceMessage.AccountID = poMessage.AccountID
        loPerformanceMessage.MarketID = poMessage.MarketID
        Dim lbFailed As Boolean = False

        ' Get the market now this is done for all orders in this message so no point doing it in all the individual orders
        Dim loMarket = Host.MarketData.GetMarket(poMessage.MarketID)

        For Each loOrderMessage In poMessage.List
            ' Returns Nothing when no order has this UniqueID, which the check below relies on.
            Dim loOrder = Me.Orders(loOrderMessage.UniqueID)
            If loOrder Is Nothing Then
                If loOrderMessage.MessageType = MessageType.OrderUpdateD Then
                    loOrder = New Order(Me, loMarket, loOrderMessage)
                    Me.Orders.Add(loOrder)
                    loOrderList.Add(loOrder)
                    ' Tracks the newest order time so a later SubscribeImp can pass it as
                    ' LastUpdate.
                    mlLastUpdate = Math.Max(mlLastUpdate, loOrder.Time.Ticks)
                Else
                    Trace.WriteLine(String.Format("OrderList::ProcessOrderUpdate Order not found and not a complete update: {0}", loOrderMessage.UniqueID), "Warning")
                End If
            Else
                ' An entry of any type not listed here is not processed, but the order is still
                ' added to the reported list.
                Select Case loOrderMessage.MessageType
                    Case MessageType.OrderUpdateD
                        loOrder.ProcessOrderUpdate(loOrderMessage, loPerformanceMessage)
                    Case MessageType.OrderFailed
                        loOrder.ProcessOrderFailed(loOrderMessage, loPerformanceMessage)
                        lbFailed = True
                    Case MessageType.OrderStatus
                        loOrder.ProcessOrderStatus(loOrderMessage, loPerformanceMessage)
                    Case MessageType.OrderTrade
                        loOrder.ProcessOrderTrade(loOrderMessage, loPerformanceMessage)
                    Case MessageType.OrderTradeLeg
                        loOrder.ProcessOrderTradeLeg(loOrderMessage, loPerformanceMessage)
                End Select
                ' An order named by several entries in one message is added once per entry, so the
                ' event list can hold the same order more than once.
                loOrderList.Add(loOrder)
                mlLastUpdate = Math.Max(mlLastUpdate, loOrder.Time.Ticks)
            End If
        Next

        If loOrderList.Count > 0 Then
            ' Before completion, updates are applied silently, except that a batch containing any
            ' OrderFailed entry is still raised. For example, a failed order during the initial
            ' load reaches OrderUpdate together with the rest of that batch.
            If mbComplete OrElse lbFailed Then
                RaiseOrderUpdate(loOrderList, poMessage.Historical)
            End If
        End If

        ' Only sent when at least one order asked for more performance data.
        If loPerformanceMessage.Count > 0 Then
            Host.DelaySendMessage(loPerformanceMessage)
        End If

        Return llMaxTime
    End Function

    ''' <summary>
    ''' Only orders that exist in Orders and whose own ProcessOrderPerformance returns True are
    ''' collected. The event is raised once for the batch, and only when the account is complete.
    ''' </summary>
    Friend Sub ProcessOrderPerformance(poMessage As MsgOrderPerformance3)
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessOrderPerformance Orders: {0}", poMessage.ToXML), "T4API")
        End If

        Dim loOrders As New List(Of Order)
        For liLoop = 0 To poMessage.Count - 1
            Dim loOrderMessage = poMessage.Item(liLoop)
            Dim loOrder = Me.Orders(loOrderMessage.UniqueID)
            If loOrder IsNot Nothing AndAlso loOrder.ProcessOrderPerformance(poMessage, loOrderMessage) Then
                loOrders.Add(loOrder)
            End If
        Next
        If loOrders.Count > 0 AndAlso mbComplete Then
            RaiseOrderPerformance(loOrders, False)
        End If
    End Sub

    ''' <summary>
    ''' Removes the non-working orders for the message's market whose trade date is on or before the
    ''' message's trade date. A TradeDate of zero ticks matches every non-working order in that
    ''' market. OrderRemoved fires even when the account is not complete.
    ''' </summary>
    Friend Sub ProcessAccountDayChange(poMessage As MsgAccountDayChange)
        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine(String.Format("OrderList::ProcessDayChange: {0}", poMessage.ToXML), "T4API")
        End If

        Dim loOrders As New List(Of Order)

        ' Find any orders for the affected market which are for a older trade date and not working
        For Each loOrder In Me.Orders
            ' Productisation relies on the subscriptions only showing a single order. Therefore, we need to also update
            ' the list of affected orders with any non-working order whit a trade date equal to the message trade date
            ' (essentially, any order created by a manual trade) so that it will be removed if it is not fully executed.
            If loOrder.Market.MarketID = poMessage.MarketID Then
                ' Working orders are always kept, whatever their trade date.
                If Not loOrder.IsWorking Then
                    If poMessage.TradeDate.Ticks = 0 OrElse (loOrder.TradeDate <= poMessage.TradeDate) Then
                        loOrders.Add(loOrder)
                    End If
                End If
            End If
        Next

        ' Remove the orders from the Orders list
        For Each loOrder In loOrders
            ' Matches are collected first and removed afterwards, so Orders is not changed while
            ' it is being enumerated.
            Me.Orders.Remove(loOrder)
        Next

        ' Raise event to notify
        If loOrders.Count > 0 Then
            RaiseOrderRemoved(loOrders)
        End If
    End Sub

    ''' <summary>
    ''' Sums position UPL in USD into mdecUPL and mdecUPLT, then refreshes the warning percentages.
    ''' It returns True if either total or any warning changed.
    ''' </summary>
    Private Function CalculateUPL(Optional ByVal pbRecalcPositions As Boolean = False) As Boolean
        Dim lbChanged As Boolean = False
        Dim ldecUPL As Decimal
        Dim ldecUPLT As Decimal

        For Each loPosition In Positions
            If pbRecalcPositions Then
                loPosition.CalculateUPL()
            End If
            ' For Spreadbet, DailyBet and DFT contracts, a long position contributes only its
            ' gains and a short position only its losses. For example, a long spreadbet at -50
            ' adds 0, a short one at +30 adds 0, and a future at -50 adds -50. A flat position
            ' adds its full UPL.
            Select Case loPosition.Market.ContractType
                Case ContractType.Spreadbet, ContractType.DailyBet, ContractType.DFT
                    If loPosition.Net > 0 Then
                        ldecUPL += Math.Max(0D, loPosition.UPLUSD)
                        ldecUPLT += Math.Max(0D, loPosition.UPLTUSD)
                    ElseIf loPosition.Net < 0 Then
                        ldecUPL += Math.Min(0D, loPosition.UPLUSD)
                        ldecUPLT += Math.Min(0D, loPosition.UPLTUSD)
                    Else
                        ldecUPL += loPosition.UPLUSD
                        ldecUPLT += loPosition.UPLTUSD
                    End If
                Case Else
                    ldecUPL += loPosition.UPLUSD
                    ldecUPLT += loPosition.UPLTUSD
            End Select
        Next
        ' The totals are stored before CalcWarning, which reads mdecUPL.
        If ldecUPL <> mdecUPL OrElse ldecUPLT <> mdecUPLT Then
            mdecUPL = ldecUPL
            mdecUPLT = ldecUPLT
            lbChanged = True
        End If

        ' CalcWarning always runs, so warnings change with a new balance or margin even when UPL
        ' does not.
        If CalcWarning() Then
            lbChanged = True
        End If

        Return lbChanged
    End Function

#Region " Property Accessors "
    Public ReadOnly Property AccountID() As String
        Get
            Return moAccountMessage.AccountID
        End Get
    End Property
    ''' <summary>
    ''' For example, a DisplayName of Main and an AccountName of ACC1 give "Main (ACC1)". An empty
    ''' DisplayName gives just "ACC1".
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            If String.IsNullOrEmpty(moAccountMessage.DisplayName) Then
                Return moAccountMessage.AccountName
            Else
                Return String.Format("{0} ({1})", moAccountMessage.DisplayName, moAccountMessage.AccountName)
            End If
        End Get
    End Property
    Public ReadOnly Property AccountNumber() As String
        Get
            Return moAccountMessage.Account
        End Get
    End Property
    Public ReadOnly Property Enabled() As AccountEnabled
        Get
            Return moAccountMessage.Enabled
        End Get
    End Property
    Public ReadOnly Property Deleted() As Boolean
        Get
            Return moAccountMessage.Deleted
        End Get
    End Property
    Public ReadOnly Property MaxClipSize() As Integer
        Get
            Return moAccountMessage.MaxClipSize
        End Get
    End Property
    Public ReadOnly Property MaxPosition() As Integer
        Get
            Return moAccountMessage.MaxPosition
        End Get
    End Property
    Public ReadOnly Property MaxAccountPosition() As Integer
        Get
            Return moAccountMessage.MaxAccountPosition
        End Get
    End Property
    Public ReadOnly Property StrategyMaxClipSize() As Integer
        Get
            Return moAccountMessage.StrategyMaxClipSize
        End Get
    End Property
    Public ReadOnly Property StrategyMaxPosition() As Integer
        Get
            Return moAccountMessage.StrategyMaxPosition
        End Get
    End Property
    Public ReadOnly Property PreTradeDisabled() As Boolean
        Get
            Return moAccountMessage.PreTradeDisabled
        End Get
    End Property
    Public ReadOnly Property PositionRollover() As Boolean
        Get
            Return moAccountMessage.PositionRollover
        End Get
    End Property
    Public ReadOnly Property PLRollover() As Boolean
        Get
            Return moAccountMessage.PLRollover
        End Get
    End Property

    ''' <summary>
    ''' Minimum balance for the account. This is the minimum amount of funds to be held in the account and cannot be traded
    ''' </summary>
    Public ReadOnly Property MinBalance() As Decimal
        Get
            Return CDec(moAccountMessage.MinBalance)
        End Get
    End Property

    ''' <summary>
    ''' Margin required for the account
    ''' </summary>
    Public ReadOnly Property MarginPC() As Integer
        Get
            Return moAccountMessage.MarginPC
        End Get
    End Property

    ''' <summary>
    ''' Margin required for the account in overnight positions.
    ''' </summary>
    Public ReadOnly Property OvernightMarginPC() As Integer
        Get
            Return moAccountMessage.OvernightMarginPC
        End Get
    End Property

    ''' <summary>
    ''' Maximum loss limit for the account in account currency
    ''' </summary>
    Public ReadOnly Property LossLimit() As Decimal
        Get
            Return CDec(moAccountMessage.LossLimit)
        End Get
    End Property

    ''' <summary>
    ''' Maximum loss limit for day positions in account currency
    ''' </summary>
    Public ReadOnly Property DayLossLimit() As Decimal
        Get
            Return CDec(moAccountMessage.DayLossLimit)
        End Get
    End Property

    ''' <summary>
    ''' Maximum loss limit in percent of funds above minimum balance
    ''' </summary>
    Public ReadOnly Property LossLimitPC() As Integer
        Get
            Return moAccountMessage.LossLimitPC
        End Get
    End Property

    ''' <summary>
    ''' Maximum loss limit in percent of funds above minimum balance for day positions
    ''' </summary>
    Public ReadOnly Property DayLossLimitPC() As Integer
        Get
            Return moAccountMessage.DayLossLimitPC
        End Get
    End Property


    ''' <summary>
    ''' Comes from the latest update. DeInitialiseConnectionData sets it to Disabled locally.
    ''' </summary>
    Public ReadOnly Property Status() As AccountStatus
        Get
            Return Me.moUpdateMessage.Status
        End Get
    End Property
    ''' <summary>
    ''' Current LOCAL account balance
    ''' </summary>
    ''' <remarks>This balance will change upon realisation of profits or losses for positions held at day end</remarks>
    Public ReadOnly Property Balance() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.Balance)
        End Get
    End Property
    ''' <summary>
    ''' Total profit or loss i.e. the net of realised and unrealised accounts. 
    ''' </summary>
    Public ReadOnly Property PL() As Decimal
        Get
            ' Server-realised P/L plus the locally summed UPL. If UPL is not enabled, mdecUPL is
            ' zero or stale.
            Return CDec(Me.moUpdateMessage.RPL) + mdecUPL
        End Get
    End Property
    Public ReadOnly Property RPL() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.RPL)
        End Get
    End Property
    Public ReadOnly Property UPL() As Decimal
        Get
            Return mdecUPL
        End Get
    End Property
    Public ReadOnly Property OvernightUPL() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.OvernightUPL)
        End Get
    End Property
    ''' <summary>
    ''' Like PL, but uses the UPLTUSD-based total mdecUPLT.
    ''' </summary>
    Public ReadOnly Property PLTrade() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.RPL) + mdecUPLT
        End Get
    End Property
    Public ReadOnly Property UPLTrade() As Decimal
        Get
            Return mdecUPLT
        End Get
    End Property
    Public ReadOnly Property Margin() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.Margin)
        End Get
    End Property
    Public ReadOnly Property AvailableCash() As Decimal
        Get
            ' Balance plus RPL minus Margin, plus local UPL. For example, 10000 + 200 - 1500 +
            ' (-300) gives 8400.
            Return CDec(Me.moUpdateMessage.Balance + Me.moUpdateMessage.RPL - Me.moUpdateMessage.Margin) + mdecUPL
        End Get
    End Property

    Public ReadOnly Property Subscribed() As Boolean
        Get
            Return mbSubscribed
        End Get
    End Property

    Public ReadOnly Property EnableUPL() As Boolean
        Get
            Return mbEnableUPL
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    ''' <summary>
    ''' Newest order time in ticks, passed with subscribe requests.
    ''' </summary>
    Friend ReadOnly Property LastUpdate() As Long
        Get
            Return mlLastUpdate
        End Get
    End Property

    Public ReadOnly Property OrderRouting() As Boolean
        Get
            Return moAccountMessage.OrderRouting
        End Get
    End Property

    Public ReadOnly Property ActiveTimeStart() As String
        Get
            Return moAccountMessage.ActiveTimeStart
        End Get
    End Property
    Public ReadOnly Property ActiveTimeStop() As String
        Get
            Return moAccountMessage.ActiveTimeStop
        End Get
    End Property
    Public ReadOnly Property WarningThresholdPL() As Integer
        Get
            Return moAccountMessage.WarningThresholdPL
        End Get
    End Property
    Public ReadOnly Property WarningThresholdLossLimit() As Integer
        Get
            Return moAccountMessage.WarningThresholdLossLimit
        End Get
    End Property

    Public ReadOnly Property WarningThresholdMargin() As Integer
        Get
            Return moAccountMessage.WarningThresholdMargin
        End Get
    End Property

#Region "Warning values and supporting calculations"

    ''' <summary>
    ''' Every figure is built from PL net of fees, that is RPL - FeesAndCommissions + mdecUPL. For
    ''' example, with Balance 10000, MinBalance 2000, RPL -500, fees 100 and UPL -200, PL is -800,
    ''' and the loss of 800 against 8000 of usable funds gives WarningPL 10. A profit gives 0
    ''' because CalcPC clamps negatives.
    ''' </summary>
    Private Function CalcWarning() As Boolean
        Dim lbChanged As Boolean = False

        Dim ldecPL As Decimal = CDec(Me.moUpdateMessage.RPL - Me.moUpdateMessage.FeesAndCommissions) + mdecUPL

        Dim liStopLossPC As Integer = CalcPC(-ldecPL, CDec(Me.moUpdateMessage.Balance - Me.moAccountMessage.MinBalance))
        If miWarningPL <> liStopLossPC Then
            miWarningPL = liStopLossPC
            lbChanged = True
        End If

        ' When LossLimit is positive, this takes the larger of two values. One is the total loss
        ' against LossLimit. The other is the day loss against DayLossLimit, where day loss is RPL
        ' + UPL - OvernightUPL and excludes fees. A DayLossLimit of zero is floored to 1 by
        ' CalcPC, so any day loss then gives loss × 100. With LossLimit 1000 and a loss of 800,
        ' the first value is 80.
        Dim liLossLimitPC As Integer
        If Me.moAccountMessage.LossLimit > 0 Then
            liLossLimitPC = Math.Max(CalcPC(-ldecPL, CDec(Me.moAccountMessage.LossLimit)), CalcPC(-(CDec(Me.moUpdateMessage.RPL + mdecUPL - Me.moUpdateMessage.OvernightUPL)), CDec(Me.moAccountMessage.DayLossLimit)))
        Else
            liLossLimitPC = 0
        End If
        Dim liLossLimitPCOfBalance As Integer
        ' Here the limit is a share of the usable funds. With Balance - MinBalance at 8000 and
        ' LossLimitPC 25, the limit is 2000, and a loss of 800 gives 40. The day variant uses
        ' DayLossLimitPC on the same base.
        If Me.moAccountMessage.LossLimitPC > 0 Then
            liLossLimitPCOfBalance = Math.Max(CalcPC(-ldecPL, CDec(Me.moUpdateMessage.Balance - Me.moAccountMessage.MinBalance) * Me.moAccountMessage.LossLimitPC / 100), CalcPC(-(CDec(Me.moUpdateMessage.RPL + mdecUPL - Me.moUpdateMessage.OvernightUPL)), CDec(Me.moUpdateMessage.Balance - Me.moAccountMessage.MinBalance) * Me.moAccountMessage.DayLossLimitPC / 100))
        Else
            liLossLimitPCOfBalance = 0
        End If

        ' The reported loss-limit warning is the larger of the fixed-amount and percent-of-funds
        ' checks, so either limit can trigger it.
        Dim liWarningLossLimit As Integer = Math.Max(liLossLimitPC, liLossLimitPCOfBalance)
        If Me.miWarningLossLimit <> liWarningLossLimit Then
            Me.miWarningLossLimit = liWarningLossLimit
            lbChanged = True
        End If

        ' Margin as a percent of usable funds plus PL. With Margin 1500, usable funds 8000 and PL
        ' -800, the result is 1500/7200 = 20.83, and CInt rounds it to 21.
        Dim liWarningMargin As Integer = CalcPC(CDec(Me.moUpdateMessage.Margin), CDec(Me.moUpdateMessage.Balance - Me.moAccountMessage.MinBalance) + ldecPL)
        If miWarningMargin <> liWarningMargin Then
            miWarningMargin = liWarningMargin
            lbChanged = True
        End If
        Return lbChanged

    End Function

    ''' <summary>
    ''' Returns pdecAmount as a whole-number percent of pdecTotal. The divisor is |pdecTotal|
    ''' floored at 1, so a zero or negative total never divides by zero. Results below 0 become 0,
    ''' and results above Int32.MaxValue are capped. CInt rounds halves to even. A decimal overflow
    ''' is caught and gives 0. For example, (800, 8000) gives 10, (-50, 8000) gives 0, and (5, 0)
    ''' gives 500.
    ''' </summary>
    Private Function CalcPC(ByVal pdecAmount As Decimal, ByVal pdecTotal As Decimal) As Integer
        Try
            Dim ldecTotal As Decimal = Math.Max(CDec(1), Math.Abs(pdecTotal))
            Dim ldecPercentage As Decimal = pdecAmount / ldecTotal * 100
            Return Math.Max(0, CInt(Math.Min(ldecPercentage, CDec(Int32.MaxValue))))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public ReadOnly Property WarningPL() As Integer
        Get
            Return miWarningPL
        End Get
    End Property
    Public ReadOnly Property WarningLossLimit() As Integer
        Get
            Return miWarningLossLimit
        End Get
    End Property

    Public ReadOnly Property WarningMargin() As Integer
        Get
            Return miWarningMargin
        End Get
    End Property

#End Region

    Public ReadOnly Property Firm() As String
        Get
            Return moAccountMessage.Firm
        End Get
    End Property
    Public ReadOnly Property Mode() As AccountMode
        Get
            Return moAccountMessage.Mode
        End Get
    End Property
    Public ReadOnly Property FeesAndCommissions() As Decimal
        Get
            Return CDec(Me.moUpdateMessage.FeesAndCommissions)
        End Get
    End Property
    Friend ReadOnly Property WideMarket() As Integer
        Get
            Return moAccountMessage.WideMarket
        End Get
    End Property
    Friend ReadOnly Property PriceBanding() As Integer
        Get
            Return moAccountMessage.PriceBanding
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Pairs a completion callback with the caller's tag. The tag is handed back in
    ''' AccountCompleteEventArgs.
    ''' </summary>
    Private Class Callback
        Public ReadOnly Method As OnAccountComplete
        Public ReadOnly Tag As Object
        Public Sub New(ByVal poCallback As OnAccountComplete, ByVal poTag As Object)
            Method = poCallback
            Tag = poTag
        End Sub
    End Class

#Region " Subscription Handler "
    Public Overrides Function ToString() As String
        ' Trim drops the trailing space when Description is empty.
        Return String.Format("{0} {1}", AccountNumber, Description).Trim()
    End Function
    Public Sub Subscribe()
        ' The parameterless and callback-only overloads enable UPL.
        Subscribe(True, Nothing, Nothing)
    End Sub
    Public Sub Subscribe(ByVal poCallback As OnAccountComplete)
        Subscribe(True, poCallback, Nothing)
    End Sub
    Public Sub Subscribe(ByVal pbEnableUPL As Boolean, ByVal poCallback As OnAccountComplete)
        Subscribe(pbEnableUPL, poCallback, Nothing)
    End Sub

    ''' <summary>
    ''' Subscribe to account information.
    ''' </summary>
    Public Sub Subscribe(ByVal pbEnableUPL As Boolean, ByVal poCallback As OnAccountComplete, ByVal poTag As Object)
        ' The callback is queued on every call, whether or not this call subscribes, so each
        ' caller is told of completion once.
        If poCallback IsNot Nothing Then
            Me.moCallbacks.Enqueue(New Callback(poCallback, poTag))
        End If

        ' Only the call that moves the account from unsubscribed to subscribed sets mbEnableUPL,
        ' sends the request and bumps the performance account count. pbEnableUPL on later calls is
        ' ignored.
        If Not Me.mbSubscribed Then
            Me.mbSubscribed = True
            Me.mbComplete = False
            mbEnableUPL = pbEnableUPL
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine(String.Format("Account::Subscribe2 Subscribing to [{0}], EnableUPL: {1}", moAccountMessage.AccountID, pbEnableUPL), "T4API")
            End If
            Me.SubscribeImp()
            Me.Host.Performance.IncrementAccountCount()
        End If

        ' If the account is already complete, the queued callbacks run at once on the calling
        ' thread.
        If mbComplete Then
            RaiseAccountCallbacks()
        End If
    End Sub

    ''' <summary>
    ''' Drains the queue until it is empty, so callbacks enqueued by another thread during the drain
    ''' also run. Each callback is removed before it is invoked, and an exception in one is traced
    ''' without stopping the rest.
    ''' </summary>
    Private Sub RaiseAccountCallbacks()
        Dim loCurrent As Callback = Nothing
        Do While moCallbacks.TryDequeue(loCurrent)
            If loCurrent.Method IsNot Nothing Then
                Try
                    loCurrent.Method.Invoke(New AccountCompleteEventArgs(Me, loCurrent.Tag))
                Catch ex As Exception
                    Trace.WriteLine("Account::RaiseAccountCallbacks Error in user callback: " & ex.ToString, "Error")
                End Try
            Else
                Tracing.WarnTrace("Account::RaiseAccountCallbacks No callback method!")
            End If
        Loop
    End Sub

    ''' <summary>
    ''' The flags are cleared before the request is sent. Queued callbacks are not discarded and run
    ''' on the next completion after a later Subscribe.
    ''' </summary>
    Public Sub Unsubscribe()
        If mbSubscribed Then
            mbSubscribed = False
            mbComplete = False
            mbEnableUPL = False
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine("Account::Unsubscribe Unsubscribing from " & moAccountMessage.AccountID, "T4API")
            End If
            UnsubscribeImp()
            Host.Performance.DecrementAccountCount()
        End If
    End Sub

    ''' <summary>
    ''' Requests the Complete buffer for this account, passing LastUpdate. The request is built and
    ''' sent under the Host lock, and Finally releases the lock even if SendMessage throws. It is
    ''' used by Subscribe, by the NotAccessible resubscribe and by InitialiseConnectionData.
    ''' </summary>
    Friend Sub SubscribeImp()
        Try
            Me.Host.EnterLock("Account::SubscribeImp")

            Dim loSubscribe As New Messages.MsgAccountSubscribe
            loSubscribe.Subscribe = AccountBuffer.Complete
            loSubscribe.Add(Me.AccountID, Me.LastUpdate)
            Me.Host.SendMessage(loSubscribe, False)

        Finally
            Me.Host.ExitLock("Account::SubscribeImp")
        End Try
    End Sub
    ''' <summary>
    ''' Sends AccountBuffer.None with a zero last-update value under the same Host lock.
    ''' </summary>
    Friend Sub UnsubscribeImp()
        Try
            Me.Host.EnterLock("Account::UnsubscribeImp")

            Dim loMessage As New MsgAccountSubscribe
            loMessage.Subscribe = AccountBuffer.None
            loMessage.Add(Me.AccountID, 0)
            Me.Host.SendMessage(loMessage, False)

        Finally
            Me.Host.ExitLock("Account::UnsubscribeImp")
        End Try
    End Sub

#End Region

#Region " Connection Data "
    ''' <summary>
    ''' Resends the subscription on a new connection only if the account is still subscribed. The
    ''' account stays incomplete until a new ProcessAccountComplete arrives.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        If Me.Subscribed Then
            SubscribeImp()
        End If
    End Sub
    ''' <summary>
    ''' Marks the local status Disabled and clears mbComplete, then raises AccountUpdate even though
    ''' the account is no longer complete, so handlers learn of the lost connection.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        If mbSubscribed Then
            moUpdateMessage.Status = AccountStatus.Disabled
            mbComplete = False
            RaiseAccountUpdate()
        End If
    End Sub

#End Region

End Class
