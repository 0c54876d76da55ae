// ReSharper disable ArrangeAccessorOwnerBody
// ReSharper disable InconsistentNaming
// ReSharper disable UnusedMember.Global
// ReSharper disable UnusedParameter.Global
// ReSharper disable UnusedMember.Local
// ReSharper disable UnusedVariable
// ReSharper disable LocalizableElement
// ReSharper disable once RedundantUsingDirective
// ReSharper disable once RedundantUsingDirective
// ReSharper disable once RedundantUsingDirective
// ReSharper disable once RedundantUsingDirective

using IBApi;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using Order = IBApi.Order;

namespace InteractiveBrokersVendor;

/// <summary>
/// Provides a wrapper class for interacting with the Interactive Brokers (IB) API, handling client connections, 
/// receiving callbacks, and dispatching events for various types of data such as account updates, market data, and order statuses.
/// Implements <see cref="IIBClient"/>, <see cref="IIBClientEvents"/>, and <see cref="IIBClientRequests"/> interfaces.
/// </summary>
internal sealed class IBClientWrapper : IIBClient, IIBClientEvents, IIBClientRequests, EWrapper
{
    /// <summary>
    /// The socket is created with this instance as its EWrapper, so every message it decodes comes
    /// back as a call to one of the lowercase callback methods below. Requests go out through the
    /// same socket.
    /// </summary>
    private readonly EClientSocket clientSocket;
    /// <summary>
    /// Shared by the socket, the EReader started in Connect and the processing loop. The reader
    /// raises it when messages are queued, the loop waits on it, and Disconnect raises it so the
    /// loop can wake and exit.
    /// </summary>
    private readonly EReaderMonitorSignal monitorSignal;
    /// <inheritdoc />
    public bool Connected
    {
        get
        {
            // Reads the socket's live state. The processing loop in Connect polls this same call
            // to decide when to stop, and connectionClosed checks it before disconnecting.
            return clientSocket.IsConnected();
        }
    }

    /// <summary>
    /// Gets the current server time.
    /// </summary>
    public string ServerTime
    {
        get
        {
            // Passed straight through from the socket on each read; nothing is cached in this
            // class.
            return clientSocket.ServerTime;
        }
    }

    #region Events

    /// <inheritdoc/>
    public Action<IBMessageManagedAccounts>? ManagedAccounts { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdateAccountValue>? UpdateAccountValue { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageContractDetails>? ContractDetails { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageRequestEnd>? ContractDetailsEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageNextValidId>? NextValidId { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageOrderStatus>? OrderStatus { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageOpenOrder>? OpenOrder { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageOpenOrderEnd>? OpenOrderEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageCompletedOrder>? CompleteOrder { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageCompletedOrderEnd>? CompleteOrderEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageExecDetails>? ExecDetails { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageRequestEnd>? ExecutionDataEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdatePortfolio>? UpdatePortfolio { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageRequestEnd>? PositionMultiEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageTickPrice>? TickPrice { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageTickSize>? TickSize { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageTickString>? TickString { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageTickGeneric>? TickGeneric { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageRequestEnd>? TickSnapshotEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageTickOptionComputation>? TickOptionComputation { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalData>? HistoricalData { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalData>? HistoricalDataUpdate { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalDataEnd>? HistoricalDataEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalSchedule>? HistoricalSchedule { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdateMarketDepth>? UpdateMarketDepth { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdateMarketDepthL2>? UpdateMarketDepthL2 { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageError>? Error { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageCommission>? OnCommissionReport { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageCurrentTime>? OnCurrentTime { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageSecurityDifinitionOptionParameter>? OnSecurityDefinitionOptionParameter { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageRequestEnd>? OnSecurityDefinitionOptionParameterEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalTicks<HistoricalTick>>? HistoricalTicks { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalTicks<HistoricalTickBidAsk>>? HistoricalTicksBidAsk { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalTicks<HistoricalTickLast>>? HistoricalTicksLast { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHeadTimestamp>? HeadTimestamp { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdatePnl>? UpdatePnl { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageUpdatePnlSingle>? UpdatePnlSingle { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageMarketRule>? MarketRule { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageNewsProviders>? NewsProviders { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalNews>? HistoricalNews { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageHistoricalNewsEnd>? HistoricalNewsEnd { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageNewsArticle>? NewsArticle { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageScannerParameters>? ScannerParameters { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageScannerData>? ScannerData { get; set; }

    /// <inheritdoc/>
    public Action<IBMessageScannerDataEnd>? ScannerDataEnd { get; set; }

    #endregion

    /// <summary>
    /// Initializes a new instance of the <see cref="IBClientWrapper"/> class.
    /// </summary>
    public IBClientWrapper()
    {
        // The signal is created first because the socket constructor takes it. The same instance
        // is later handed to the EReader, so both sides wait on and raise one object.
        monitorSignal = new EReaderMonitorSignal();
        clientSocket = new EClientSocket(this, monitorSignal);
    }

    /// <inheritdoc />
    public void Connect(string host, int port, int clientId, CancellationToken token)
    {
        // The token is not passed to eConnect, so a cancellation that arrives while connecting is
        // only noticed at the checks after it returns.
        clientSocket.eConnect(host,port,clientId);

        // Returning here leaves the socket open with no reader started, so no incoming message is
        // dispatched on this connection.
        if (token.IsCancellationRequested)
            return;

        // The reader is built after eConnect so it reads from the connection just opened. Start
        // runs it on its own thread, where it queues incoming messages and raises monitorSignal.
        var reader = new EReader(clientSocket, monitorSignal);

        reader.Start();

        if (token.IsCancellationRequested)
            return;

        // A long-running task gets a dedicated thread for the blocking wait. The token only stops
        // the task if it is cancelled before the task starts. Once the task is running, the loop
        // ends only when the socket reports it is disconnected.
        Task.Factory.StartNew(() =>
        {
            while (clientSocket.IsConnected())
            {
                try
                {
                    // Blocks until the reader or Disconnect raises the signal. Then processMsgs
                    // decodes the queued messages and calls this class's callbacks on this thread,
                    // so every event handler runs here rather than on the caller's thread.
                    monitorSignal.waitForSignal();
                    reader.processMsgs();
                }
                catch (Exception ex)
                {
                    // Any exception from decoding or from a subscriber's handler is logged and the
                    // loop continues, so one failing handler does not stop later messages.
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
    }

    /// <inheritdoc/>
    public void Disconnect()
    {
        // Disconnecting first and then signalling wakes the loop if it is blocked in
        // waitForSignal. It then sees IsConnected return false and leaves.
        clientSocket.eDisconnect();
        monitorSignal.issueSignal();
    }

    /// <inheritdoc/>
    public void connectionClosed()
    {
        // Disconnect runs only if the socket still reports connected. That call also raises the
        // signal, so the processing loop can wake and exit.
        if(Connected)
            Disconnect();
    }

    /// <inheritdoc/>
    public void managedAccounts(string accountsList)
    {
        // Each forwarder uses ?. on its handler, so when no subscriber is set the message object
        // is not even constructed and the data is dropped. The raw comma-separated string is split
        // into names by the message constructor.
        ManagedAccounts?.Invoke(new IBMessageManagedAccounts(accountsList));
    }

    /// <inheritdoc/>
    public void updateAccountValue(string key, string value, string currency, string accountName)
    {
        // Arguments are reordered: the account name comes first in the message, before key, value
        // and currency.
        UpdateAccountValue?.Invoke(new IBMessageUpdateAccountValue(accountName, key, value, currency));
    }

    /// <inheritdoc/>
    public void accountUpdateMulti(int requestId, string account, string modelCode, string key, string value, string currency)
    {
        // Multi-account updates are raised on the same UpdateAccountValue event as plain account
        // updates. requestId and modelCode are dropped, so subscribers cannot tell the two sources
        // apart.
        UpdateAccountValue?.Invoke(new IBMessageUpdateAccountValue(account, key, value, currency));
    }

    /// <inheritdoc/>
    public void contractDetails(int reqId, ContractDetails contractDetails)
    {
        // The request id travels in the message so subscribers can match details to their request.
        // contractDetailsEnd sends the same id in a plain request-end message.
        ContractDetails?.Invoke(new IBMessageContractDetails(reqId, contractDetails));
    }

    /// <inheritdoc/>
    public void contractDetailsEnd(int reqId)
    {
        // The end marker reuses the shared request-end message, carrying only the request id.
        ContractDetailsEnd?.Invoke(new IBMessageRequestEnd(reqId));
    }

    /// <inheritdoc/>
    public void nextValidId(int orderId)
    {
        // The id is forwarded unchanged; RequestIds below is the call that asks the socket for it.
        NextValidId?.Invoke(new IBMessageNextValidId(orderId));
    }

    /// <inheritdoc/>
    public void orderStatus(int orderId, string status, decimal filled, decimal remaining, double avgFillPrice, long permId, int parentId, double lastFillPrice,
        int clientId, string whyHeld, double mktCapPrice)
    {
        // All eleven status values are forwarded in the callback's own order.
        OrderStatus?.Invoke(new IBMessageOrderStatus(orderId, status, filled, remaining, avgFillPrice, permId, parentId, lastFillPrice, clientId, whyHeld, mktCapPrice));                        
    }

    /// <inheritdoc/>
    public void openOrder(int orderId, Contract contract, Order order, OrderState orderState)
    {
        // Order id, contract, order and state are passed together, so a subscriber can rebuild the
        // order from one message.
        OpenOrder?.Invoke(new IBMessageOpenOrder(orderId, contract, order, orderState));
    }

    /// <inheritdoc/>
    public void openOrderEnd()
    {
        // Marks the end of the open-order list; the message carries no data.
        OpenOrderEnd?.Invoke(new IBMessageOpenOrderEnd());
    }

    /// <inheritdoc/>
    public void execDetails(int reqId, Contract contract, Execution execution)
    {
        // Each execution keeps the request id given to RequestExecutions, so results can be
        // grouped by request.
        ExecDetails?.Invoke(new IBMessageExecDetails(reqId, contract, execution));
    }

    /// <inheritdoc/>
    public void execDetailsEnd(int reqId)
    {
        // Execution details end under the name ExecutionDataEnd, using the shared request-end
        // message with the request id.
        ExecutionDataEnd?.Invoke(new IBMessageRequestEnd(reqId));
    }

    /// <inheritdoc/>
    public void updatePortfolio(Contract contract, decimal position, double marketPrice, double marketValue, double averageCost, double unrealisedPNL,
        double realisedPNL, string accountName)
    {
        // Portfolio values are forwarded in callback order, with the account name last.
        UpdatePortfolio?.Invoke(new IBMessageUpdatePortfolio(contract, position, marketPrice, marketValue, averageCost, unrealisedPNL, realisedPNL, accountName));
    }

    /// <inheritdoc/>
    public void positionMulti(int requestId, string account, string modelCode, Contract contract, decimal pos, double avgCost)
    {
        // Multi-position rows reuse the portfolio event. Market price, market value and both PnL
        // figures are filled with 0, and requestId and modelCode are dropped, so subscribers see
        // zeros rather than prices for these rows.
        UpdatePortfolio?.Invoke(new IBMessageUpdatePortfolio(contract, pos, 0, 0, avgCost, 0, 0, account));
    }

    /// <inheritdoc/>
    public void commissionReport(CommissionReport commissionReport)
    {
        // The library's report object is flattened into the message's own fields, with the
        // execution id first and the yield redemption date last.
        OnCommissionReport?.Invoke(new IBMessageCommission(commissionReport.ExecId, commissionReport.Commission,
            commissionReport.Currency, commissionReport.RealizedPNL, commissionReport.Yield, commissionReport.YieldRedemptionDate));
    }

    /// <inheritdoc/>
    public void currentTime(long time)
    {
        // The time is forwarded as the raw long the callback received, with no conversion.
        OnCurrentTime?.Invoke(new IBMessageCurrentTime(time));
    }

    /// <inheritdoc/>
    public void securityDefinitionOptionParameter(int reqId, string exchange, int underlyingConId, string tradingClass, string multiplier,
        HashSet<string> expirations, HashSet<double> strikes)
    {
        // The expiration and strike sets are handed to the message as received. The end of the
        // list comes through securityDefinitionOptionParameterEnd with the same reqId.
        OnSecurityDefinitionOptionParameter?.Invoke(new IBMessageSecurityDifinitionOptionParameter(reqId, exchange, underlyingConId, tradingClass, multiplier,
            expirations, strikes));
    }

    /// <inheritdoc/>
    public void securityDefinitionOptionParameterEnd(int reqId)
    {
        OnSecurityDefinitionOptionParameterEnd?.Invoke(new IBMessageRequestEnd(reqId));
    }

    /// <inheritdoc/>
    public void pnl(int reqId, double dailyPnL, double unrealizedPnL, double realizedPnL)
    {
        // Account-level PnL. The single-position variant below also carries position size and
        // value.
        UpdatePnl?.Invoke(new IBMessageUpdatePnl(reqId, dailyPnL, unrealizedPnL, realizedPnL));
    }

    /// <inheritdoc/>
    public void pnlSingle(int reqId, decimal pos, double dailyPnL, double unrealizedPnL, double realizedPnL, double value)
    {
        UpdatePnlSingle?.Invoke(new IBMessageUpdatePnlSingle(reqId, pos, dailyPnL, unrealizedPnL, realizedPnL, value));
    }

    /// <inheritdoc/>
    public void tickPrice(int tickerId, int field, double price, TickAttrib attribs)
    {
        // Tick callbacks keep field as the raw tick type number and tickerId as the id given to
        // RequestMarketData, so subscribers match ticks by that id.
        TickPrice?.Invoke(new IBMessageTickPrice(tickerId, field, price, attribs));
    }

    /// <inheritdoc/>
    public void tickSize(int tickerId, int field, decimal size)
    {
        TickSize?.Invoke(new IBMessageTickSize(tickerId, field, size));
    }

    /// <inheritdoc/>
    public void tickString(int tickerId, int field, string value)
    {
        TickString?.Invoke(new IBMessageTickString(tickerId, field, value));        
    }

    /// <inheritdoc/>
    public void tickGeneric(int tickerId, int field, double value)
    {
        TickGeneric?.Invoke(new IBMessageTickGeneric(tickerId, field, value));        
    }

    /// <inheritdoc/>
    public void tickSnapshotEnd(int tickerId)
    {
        // Snapshot completion reuses the request-end message, with the ticker id as its request
        // id.
        TickSnapshotEnd?.Invoke(new IBMessageRequestEnd(tickerId));
    }

    /// <inheritdoc/>
    public void tickOptionComputation(int tickerId, int field, int tickAttrib, double impliedVolatility, double delta,
        double optPrice, double pvDividend, double gamma, double vega, double theta, double undPrice)
    {
        // This overload, with tickAttrib, is the one that raises TickOptionComputation. The
        // overload further down without it has an empty body.
        TickOptionComputation?.Invoke(new IBMessageTickOptionComputation(tickerId, field, tickAttrib, impliedVolatility, delta, optPrice, pvDividend, gamma, vega, theta, undPrice));
    }

    /// <inheritdoc/>
    public void historicalData(int reqId, Bar bar)
    {
        // Initial bars and live update bars share a message type but go to separate events, so
        // subscribers tell them apart by which event fired.
        HistoricalData?.Invoke(new IBMessageHistoricalData(reqId, bar));
    }

    /// <inheritdoc/>
    public void historicalDataUpdate(int reqId, Bar bar)
    {
        HistoricalDataUpdate?.Invoke(new IBMessageHistoricalData(reqId, bar));
    }

    /// <inheritdoc/>
    public void historicalDataEnd(int reqId, string start, string end)
    {
        // The start and end strings are passed as received, without parsing.
        HistoricalDataEnd?.Invoke(new IBMessageHistoricalDataEnd(reqId, start, end));
    }

    /// <inheritdoc/>
    public void historicalTicks(int reqId, HistoricalTick[] ticks, bool done)
    {
        // Each of the three historical tick kinds has its own event. done is forwarded unchanged
        // with each batch.
        HistoricalTicks?.Invoke(new IBMessageHistoricalTicks<HistoricalTick>(reqId, ticks, done));
    }

    /// <inheritdoc/>
    public void historicalTicksBidAsk(int reqId, HistoricalTickBidAsk[] ticks, bool done)
    {
        HistoricalTicksBidAsk?.Invoke(new IBMessageHistoricalTicks<HistoricalTickBidAsk>(reqId, ticks, done));
    }

    /// <inheritdoc/>
    public void historicalTicksLast(int reqId, HistoricalTickLast[] ticks, bool done)
    {
        HistoricalTicksLast?.Invoke(new IBMessageHistoricalTicks<HistoricalTickLast>(reqId, ticks, done));
    }

    /// <inheritdoc/>
    public void headTimestamp(int reqId, string headTimestamp)
    {
        // The head timestamp string is forwarded unparsed with its request id.
        HeadTimestamp?.Invoke(new IBMessageHeadTimestamp(reqId, headTimestamp));
    }

    /// <inheritdoc/>
    public void historicalSchedule(int reqId, string startDateTime, string endDateTime, string timeZone, HistoricalSession[] sessions)
    {
        HistoricalSchedule?.Invoke(new IBMessageHistoricalSchedule(reqId, startDateTime, endDateTime, timeZone, sessions));
    }

    /// <inheritdoc/>
    public void updateMktDepth(int tickerId, int position, int operation, int side, double price, decimal size)
    {
        // Depth updates keep position, operation and side as raw numbers.
        UpdateMarketDepth?.Invoke(new IBMessageUpdateMarketDepth(tickerId, position, operation, side, price, size));
    }

    /// <inheritdoc/>
    public void updateMktDepthL2(int tickerId, int position, string marketMaker, int operation, int side, double price, decimal size, bool isSmartDepth)
    {
        // The market maker name moves from third place in the callback to after size in the
        // message, followed by isSmartDepth.
        UpdateMarketDepthL2?.Invoke(new IBMessageUpdateMarketDepthL2(tickerId, position, operation, side, price, size, marketMaker, isSmartDepth));
    }

    /// <inheritdoc/>
    public void error(int id, int errorCode, string errorMsg, string advancedOrderRejectJson)
    {
        // advancedOrderRejectJson is not forwarded. id becomes the message's request id through
        // its base type.
        Error?.Invoke(new IBMessageError(id, errorCode, errorMsg));
    }

    /// <inheritdoc/>
    public void marketRule(int marketRuleId, PriceIncrement[] priceIncrements)
    {
        MarketRule?.Invoke(new IBMessageMarketRule(marketRuleId, priceIncrements));
    }

    /// <inheritdoc/>
    public void newsProviders(NewsProvider[] newsProviders)
    {
        NewsProviders?.Invoke(new IBMessageNewsProviders(newsProviders));
    }

    /// <inheritdoc/>
    public void newsArticle(int requestId, int articleType, string articleText)
    {
        NewsArticle?.Invoke(new IBMessageNewsArticle(requestId, articleType, articleText));
    }

    /// <inheritdoc/>
    public void historicalNews(int requestId, string time, string providerCode, string articleId, string headline)
    {
        // Each headline arrives as its own message; historicalNewsEnd closes the request with the
        // same id.
        HistoricalNews?.Invoke(new IBMessageHistoricalNews(requestId, time, providerCode, articleId, headline));
    }

    /// <inheritdoc/>
    public void historicalNewsEnd(int requestId, bool hasMore)
    {
        HistoricalNewsEnd?.Invoke(new IBMessageHistoricalNewsEnd(requestId, hasMore));
    }

    /// <inheritdoc/>
    public void scannerParameters(string xml)
    {
        // The scanner parameter XML is forwarded as one unparsed string.
        ScannerParameters?.Invoke(new IBMessageScannerParameters(xml));
    }

    /// <inheritdoc/>
    public void scannerData(int reqId, int rank, ContractDetails contractDetails, string distance, string benchmark, string projection, string legsStr)
    {
        // Each ranked scanner row is raised separately; scannerDataEnd marks the end for the same
        // reqId.
        ScannerData?.Invoke(new IBMessageScannerData(reqId, rank, contractDetails, distance, benchmark, projection, legsStr));
    }

    /// <inheritdoc/>
    public void scannerDataEnd(int reqId)
    {
        ScannerDataEnd?.Invoke(new IBMessageScannerDataEnd(reqId));
    }

    /// <inheritdoc/>
    public void RequestAccountUpdates(bool subscribe, string acctCode)
    {
        // Request methods from here forward straight to the socket. Their replies come back later
        // through the callbacks above, on the processing thread.
        clientSocket.reqAccountUpdates(subscribe, acctCode);
    }

    /// <inheritdoc/>
    public void RequestPositions()
    {
        clientSocket.reqPositions();
    }

    /// <inheritdoc/>
    public void RequestAccountUpdatesMulti(int reqId, bool ledgerAndNLV, string acctCode)
    {
        // The interface takes ledgerAndNLV before the account code, but the socket takes the
        // account, the model code and then the flag. Model code is always an empty string here.
        clientSocket.reqAccountUpdatesMulti(reqId, acctCode, "", ledgerAndNLV);
    }

    /// <inheritdoc/>
    public void RequestPositionsMulti(int reqId, string accountCode)
    {
        // Model code is passed as an empty string, as in the other account-level requests here.
        clientSocket.reqPositionsMulti(reqId, accountCode, "");
    }

    /// <inheritdoc/>
    public void RequestPnl(int reqId, string accountCode)
    {
        clientSocket.reqPnL(reqId, accountCode, "");
    }

    /// <inheritdoc/>
    public void CancelPnl(int reqId)
    {
        // Cancels by the request id that was given when the PnL subscription started.
        clientSocket.cancelPnL(reqId);
    }

    /// <inheritdoc/>
    public void RequestPnlSingle(int reqId, string account, int conId)
    {
        clientSocket.reqPnLSingle(reqId, account, "", conId);
    }

    /// <inheritdoc/>
    public void CancelPnlSingle(int reqId)
    {
        clientSocket.cancelPnLSingle(reqId);
    }

    /// <inheritdoc/>
    public void CancelPositionsMulty(int reqId)
    {
        clientSocket.cancelPositionsMulti(reqId);
    }

    /// <inheritdoc/>
    public void RequestContractDetails(int reqId, Contract contract)
    {
        // Replies come as ContractDetails events tagged with reqId, followed by ContractDetailsEnd
        // with the same id.
        clientSocket.reqContractDetails(reqId, contract);
    }

    /// <inheritdoc/>
    public void RequestIds(int numIds)
    {
        // numIds is forwarded as given; the reply arrives through nextValidId.
        clientSocket.reqIds(numIds);
    }

    /// <inheritdoc/>
    public void PlaceOrder(int id, Contract contract, Order order)
    {
        // The id passed here is the order id on the socket call; later status and open-order
        // callbacks carry it back.
        clientSocket.placeOrder(id, contract, order);
    }

    /// <inheritdoc/>
    public void CancelOrder(int orderId, OrderCancel orderCancel)
    {
        clientSocket.cancelOrder(orderId, orderCancel);
    }

    /// <inheritdoc/>
    public void RequestHistoricalData(int tickerId, Contract contract, string endDateTime, string durationString, string barSizeSetting, string whatToShow, int useRTH, bool keepUpToDate)
    {
        // formatDate is fixed at 1 and chart options are an empty list; the other settings come
        // from the caller. With keepUpToDate set, later bars arrive through historicalDataUpdate.
        clientSocket.reqHistoricalData(tickerId, contract, endDateTime, durationString, barSizeSetting, whatToShow, useRTH, 1, keepUpToDate, new List<TagValue>());
    }

    /// <inheritdoc/>
    public void CancelHistoricalData(int requestId)
    {
        clientSocket.cancelHistoricalData(requestId);
    }

    /// <inheritdoc/>
    public void RequestMarketData(int tickerId, Contract contract, string genericTickList, bool snapshot)
    {
        // The single snapshot flag is passed for both the snapshot and regulatory snapshot
        // parameters, and market data options are an empty list.
        clientSocket.reqMktData(tickerId, contract, genericTickList, snapshot, snapshot, new List<TagValue>());
    }

    /// <inheritdoc/>
    public void CancelMarketData(int tickerId)
    {
        // Cancels by the same tickerId that RequestMarketData was given.
        clientSocket.cancelMktData(tickerId);
    }

    /// <inheritdoc/>
    public void RequestMarketDepth(int tickerId, Contract contract, int numRows, bool isSmartMarketDepth)
    {
        clientSocket.reqMarketDepth(tickerId, contract, numRows, isSmartMarketDepth, new List<TagValue>());
    }

    /// <inheritdoc/>
    public void CancelMarketDepth(int tickerId, bool isSmartMarketDepth)
    {
        // isSmartMarketDepth is passed to the cancel call as given.
        clientSocket.cancelMktDepth(tickerId, isSmartMarketDepth);
    }

    /// <inheritdoc/>
    public void RequestExecutions(int reqId, ExecutionFilter filter)
    {
        clientSocket.reqExecutions(reqId, filter);
    }

    /// <inheritdoc/>
    public void ReqAutoOpenOrders(bool autoBind)
    {
        clientSocket.reqAutoOpenOrders(autoBind);
    }

    /// <inheritdoc/>
    public void ReqMarketDataType(int marketDataType)
    {
        clientSocket.reqMarketDataType(marketDataType);
    }

    /// <inheritdoc/>
    public void ReqAllOpenOrders()
    {
        clientSocket.reqAllOpenOrders();
    }

    /// <inheritdoc/>
    public void ReqCompletedOrders(bool apiOnly)
    {
        clientSocket.reqCompletedOrders(apiOnly);
    }

    /// <inheritdoc/>
    public void ReqCurrentTime()
    {
        clientSocket.reqCurrentTime();
    }

    /// <inheritdoc/>
    public void ReqSecDefOptParams(int reqId, string underlyingSymbol, string futFopExchange, string underlyingSecType, int underlyingConId)
    {
        clientSocket.reqSecDefOptParams(reqId, underlyingSymbol, futFopExchange, underlyingSecType, underlyingConId);
    }

    /// <inheritdoc/>
    public void ReqExerciseOption(int tickerId, Contract contract, int exerciseAction, int exerciseQuantity, string account, int ovrd, string manualOrderTime, string customerAccount, bool professionalCustomer)
    {
        clientSocket.exerciseOptions(tickerId, contract, exerciseAction, exerciseQuantity, account, ovrd, manualOrderTime, customerAccount, professionalCustomer);
    }

    /// <inheritdoc/>
    public void ReqHistoricalTicks(int reqId, Contract contract, string startDateTime, string endDateTime, int numberOfTicks, string whatToShow, int useRth, bool ignoreSize, List<TagValue> miscOptions)
    {
        clientSocket.reqHistoricalTicks(reqId, contract, startDateTime, endDateTime, numberOfTicks, whatToShow, useRth, ignoreSize, miscOptions);
    }

    /// <inheritdoc/>
    public void RequestAccountSummury(int reqId, string group, string tags)
    {
        clientSocket.reqAccountSummary(reqId, group, tags);
    }

    /// <inheritdoc/>
    public void SetServerLogLevel(int logLevel)
    {
        clientSocket.setServerLogLevel(logLevel);
    }

    /// <inheritdoc/>
    public void RequestMarketRule(int marketRuleId)
    {
        clientSocket.reqMarketRule(marketRuleId);
    }

    /// <inheritdoc/>
    public void RequestNewsProviders()
    {
        clientSocket.reqNewsProviders();
    }

    /// <inheritdoc/>
    public void RequestHistoricalNewsHeadlines(int requestId, int conId, string providerCodes, string startDateTime, string endDateTime, int totalResults)
    {
        // Historical news options are passed as null rather than as a list.
        clientSocket.reqHistoricalNews(requestId, conId, providerCodes, startDateTime, endDateTime, totalResults, null);
    }

    /// <inheritdoc/>
    public void RequestNewsArticle(int requestId, string providerCode, string articleId, List<TagValue> newsArticleOptions)
    {
        clientSocket.reqNewsArticle(requestId, providerCode, articleId, newsArticleOptions);
    }

    /// <inheritdoc/>
    public void ReqScannerParameters()
    {
        clientSocket.reqScannerParameters();
    }

    /// <inheritdoc/>
    public void ReqScannerSubscription(int reqId, ScannerSubscription subscription, List<TagValue> scannerSubscriptionOptions, List<TagValue> scannerSubscriptionFilterOptions)
    {
        clientSocket.reqScannerSubscription(reqId, subscription, scannerSubscriptionOptions, scannerSubscriptionFilterOptions);
    }

    /// <inheritdoc/>
    public void ReqHeadTimestamp(int tickerId, Contract contract, string whatToShow, int useRTH, int formatDate)
    {
        // formatDate here comes from the caller, unlike RequestHistoricalData, which fixes it at
        // 1.
        clientSocket.reqHeadTimestamp(tickerId, contract, whatToShow, useRTH, formatDate);
    }

    /// <summary>
    /// Socket and reader errors delivered as an exception or a plain string land in these two
    /// overloads. Their bodies are empty, so they never reach the Error event; only the
    /// four-argument error above is forwarded.
    /// </summary>
    public void error(Exception e)
    {
    }

    public void error(string str)
    {
    }

    /// <summary>
    /// Callbacks with empty bodies, like this one, exist only to satisfy EWrapper. The data they
    /// receive is discarded and no event is raised.
    /// </summary>
    public void tickEFP(int tickerId, int tickType, double basisPoints, string formattedBasisPoints, double impliedFuture,
        int holdDays, string futureExpiry, double dividendImpact, double dividendsToExpiry)
    {
    }

    public void deltaNeutralValidation(int reqId, DeltaNeutralContract deltaNeutralContract)
    {
    }

    /// <summary>
    /// This overload has no tickAttrib and does nothing; only the overload above raises
    /// TickOptionComputation.
    /// </summary>
    public void tickOptionComputation(int tickerId, int field, double impliedVolatility, double delta, double optPrice, double pvDividend,
        double gamma, double vega, double theta, double undPrice)
    {
    }

    public void accountSummary(int reqId, string account, string tag, string value, string currency)
    {
    }

    public void accountSummaryEnd(int reqId)
    {
    }

    public void bondContractDetails(int reqId, ContractDetails contract)
    {
    }

    public void updateAccountTime(string timestamp)
    {
    }

    public void accountDownloadEnd(string account)
    {
    }

    public void fundamentalData(int reqId, string data)
    {
    }

    public void marketDataType(int reqId, int marketDataType)
    {
    }

    public void updateNewsBulletin(int msgId, int msgType, string message, string origExchange)
    {
    }

    public void position(string account, Contract contract, decimal pos, double avgCost)
    {
    }

    public void positionEnd()
    {
    }

    public void realtimeBar(int reqId, long time, double open, double high, double low, double close, decimal volume, decimal WAP, int count)
    {
    }

    public void receiveFA(int faDataType, string faXmlData)
    {
    }

    public void verifyMessageAPI(string apiData)
    {
    }

    public void verifyCompleted(bool isSuccessful, string errorText)
    {
    }

    public void displayGroupList(int reqId, string groups)
    {
    }

    public void displayGroupUpdated(int reqId, string contractInfo)
    {
    }

    public void verifyAndAuthMessageAPI(string apiData, string xyzChallenge)
    {
    }

    public void verifyAndAuthCompleted(bool isSuccessful, string errorText)
    {
    }

    /// <summary>
    /// Connect does not wait for this acknowledgement; it starts the reader right after eConnect
    /// returns.
    /// </summary>
    public void connectAck()
    {
    }

    public void positionMultiEnd(int requestId)
    {
        // Unlike its neighbours, the end of a multi-position request is forwarded, through the
        // shared request-end message.
        PositionMultiEnd?.Invoke(new IBMessageRequestEnd(requestId));
    }

    public void accountUpdateMultiEnd(int requestId)
    {
    }

    public void softDollarTiers(int reqId, SoftDollarTier[] tiers)
    {
    }

    public void familyCodes(FamilyCode[] familyCodes)
    {
    }

    public void symbolSamples(int reqId, ContractDescription[] contractDescriptions)
    {
    }

    public void mktDepthExchanges(DepthMktDataDescription[] depthMktDataDescriptions)
    {
    }

    public void tickNews(int tickerId, long timeStamp, string providerCode, string articleId, string headline, string extraData)
    {
    }

    public void smartComponents(int reqId, Dictionary<int, KeyValuePair<string, char>> theMap)
    {
    }

    public void tickReqParams(int tickerId, double minTick, string bboExchange, int snapshotPermissions)
    {
    }

    public void histogramData(int reqId, HistogramEntry[] data)
    {
    }

    public void rerouteMktDataReq(int reqId, int conId, string exchange)
    {
    }

    public void rerouteMktDepthReq(int reqId, int conId, string exchange)
    {
    }

    public void tickByTickAllLast(int reqId, int tickType, long time, double price, decimal size, TickAttribLast tickAttriblast, string exchange, string specialConditions)
    {
    }

    public void tickByTickBidAsk(int reqId, long time, double bidPrice, double askPrice, decimal bidSize, decimal askSize, TickAttribBidAsk tickAttribBidAsk)
    {
    }

    public void tickByTickMidPoint(int reqId, long time, double midPoint)
    {
    }

    public void orderBound(long orderId, int apiClientId, int apiOrderId)
    {
    }

    public void completedOrder(Contract contract, Order order, OrderState orderState)
    {
        // The completed-order callback has no order id, so 0 is passed as the message's id, and
        // subscribers cannot use that value to identify the order.
        CompleteOrder?.Invoke(new IBMessageCompletedOrder(0, contract, order, orderState));
    }

    public void completedOrdersEnd()
    {
        // Raised once the completed-order list ends; the message carries no data.
        CompleteOrderEnd?.Invoke(new IBMessageCompletedOrderEnd());
    }

    public void replaceFAEnd(int reqId, string text)
    {
    }

    public void wshMetaData(int reqId, string dataJson)
    {
    }

    public void wshEventData(int reqId, string dataJson)
    {
    }

    public void userInfo(int reqId, string whiteBrandingId)
    {
    }
}
