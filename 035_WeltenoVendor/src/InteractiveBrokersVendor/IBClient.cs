/*
 * Combines four separate IBClientWrapper connections into one IIBClient: a main connection, an
 * instrument connection, a history connection and a scanner connection. Each public request method
 * forwards to one fixed wrapper, so every kind of request always travels over the same socket.
 * Replies come back on that wrapper's callbacks, which the constructor subscribes to private or
 * public handlers that re-raise them through this class's Action properties. Connect must be
 * called before any request, and Dispose removes every handler that the constructor attached.
 */
using IBApi;
using InteractiveBrokersVendor;
using System.Text.Json;
using ScreenerDataModelsLibrary.Enums;


namespace InteractiveBrokersVendor;

internal sealed class IBClient : IIBClient, IDisposable
{
    /// <summary>
    /// Security type codes written into Contract.SecType. They are plain strings, so a comparison
    /// with == is exact and case-sensitive; "stk" would not match SECTYPE_STOCK.
    /// </summary>
    public const string SECTYPE_STOCK = "STK";
    public const string SECTYPE_FUTURE = "FUT";
    public const string SECTYPE_CFD = "CFD";
    public const string SECTYPE_INDEX = "IND";
    public const string SECTYPE_CASH = "CASH";
    public const string SECTYPE_BAG = "BAG";
    public const string SECTYPE_BOND = "BOND";
    public const string SECTYPE_WARRANT = "WAR";
    public const string SECTYPE_COMMODITY = "CMDTY";
    public const string SECTYPE_BILL = "BILL";
    public const string SECTYPE_FUND = "FUND";
    public const string SECTYPE_FORWARD = "FWD";
    public const string SECTYPE_CRYPTO = "CRYPTO";
    public const string SECTYPE_OPTION = "OPT";
    public const string SECTYPE_FUTUREOPTION = "FOP";
    public const string SECTYPE_INDEXOPTION = "IOPT";

    /// <summary>
    /// Side values for Order.Action when placing an order.
    /// </summary>
    public const string ACTION_BUY = "BUY";
    public const string ACTION_SELL = "SELL";

    /// <summary>
    /// Side values reported on executions, which differ from the order side strings; code that
    /// matches executions to orders has to map BOT to BUY and SLD to SELL.
    /// </summary>
    public const string EXECUTION_BUY = "BOT";
    public const string EXECUTION_SELL = "SLD";

    /// <summary>
    /// Status strings reported in order status callbacks. The cancelled status is spelled
    /// "Cancelled", so a string comparison with the single-l spelling would never match.
    /// </summary>
    public const string ORDER_STATUS_PENDINGSUBMIT = "PendingSubmit";
    public const string ORDER_STATUS_PENDINGCANCEL = "PendingCancel";
    public const string ORDER_STATUS_PRESUBMITTED = "PreSubmitted";
    public const string ORDER_STATUS_SUBMITTED = "Submitted";
    public const string ORDER_STATUS_CANCELED = "Cancelled";
    public const string ORDER_STATUS_FILLED = "Filled";
    public const string ORDER_STATUS_INACTIVE = "Inactive";
    public const string ORDER_STATUS_PARTIALLYFILLED = "PartiallyFilled";
    public const string ORDER_STATUS_APIPENDING = "ApiPending";
    public const string ORDER_STATUS_APICANCELLED = "ApiCancelled";
    public const string ORDER_STATUS_ERROR = "Error";

    /// <summary>
    /// Time-in-force codes for Order.Tif.
    /// </summary>
    public const string TIFF_DAY = "DAY";
    public const string TIFF_GOODTILLCANCEL = "GTC";
    public const string TIFF_IMMEDIATEORCANCEL = "IOC";
    public const string TIFF_FILLORKILL = "FOK";
    public const string TIFF_GOODTILLDATE = "GTD";
    public const string TIFF_MARKETONOPEN = "OPG";

    /// <summary>
    /// Order type codes for Order.OrderType; several of them contain a space, such as "PEG MKT" and
    /// "STP LMT", and must be sent exactly as written.
    /// </summary>
    public const string ORDERTYPE_MARKET = "MKT";
    public const string ORDERTYPE_MARKETONCLOSE = "MOC";
    public const string ORDERTYPE_LIMIT = "LMT";
    public const string ORDERTYPE_LIMITONCLOSE = "LOC";
    public const string ORDERTYPE_PEGGEDTOMARKET = "PEG MKT";
    public const string ORDERTYPE_STOP = "STP";
    public const string ORDERTYPE_STOPLIMIT = "STP LMT";
    public const string ORDERTYPE_TRAILINGSTOP = "TRAIL";
    public const string ORDERTYPE_RELATIVE = "REL";
    public const string ORDERTYPE_VOLUMEWEIGHTEDAVERAGEPRICE = "VWAP";
    /// <summary>
    /// Holds the same string as ORDERTYPE_TRALLING_STOP_LIMIT below, so a check against either
    /// constant matches the same orders.
    /// </summary>
    public const string ORDERTYPE_TRAILINGSTOPLIMIT = "TRAIL LIMIT";
    public const string ORDERTYPE_VOLATILITY = "VOL";
    public const string ORDERTYPE_NONE = "NONE";
    public const string ORDERTYPE_DEFAULT = "Default";
    public const string ORDERTYPE_SCALE = "SCALE";
    public const string ORDERTYPE_MARKETIFTOUCHED = "MIT";
    public const string ORDERTYPE_LIMITIFTOUCHED = "LIT";
    public const string ORDERTYPE_PEGGED_TO_MIDPOINT = "PEG MID";
    public const string ORDERTYPE_TRALLING_LIMIT_IF_TOUCHED = "TRAIL LIT";
    public const string ORDERTYPE_TRALLING_MARKET_IF_TOUCHED = "TRAIL MIT";
    public const string ORDERTYPE_TRALLING_STOP_LIMIT = "TRAIL LIMIT";
    public const string ORDERTYPE_BOX_TOP = "BOX TOP";
    /// <summary>
    /// Same value as ORDERTYPE_VOLUMEWEIGHTEDAVERAGEPRICE above.
    /// </summary>
    public const string ORDERTYPE_VWAP = "VWAP";
    public const string ORDERTYPE_MARKET_TO_LIMIT = "MTL";
    public const string ORDERTYPE_MARKET_WITH_PROTECTION = "MKT PRT";
    public const string ORDERTYPE_TWAP = "TWAP";
    /// <summary>
    /// Date-only pattern, giving an eight-digit year, month and day with no separators.
    /// </summary>
    public const string DATE_TIME_FORMAT = "yyyyMMdd";
    /// <summary>
    /// Pattern for end or start times sent with history requests, with a dash between the date and
    /// the time; the UTC in the name refers to how the value is meant to be built, since the
    /// pattern itself holds no zone.
    /// </summary>
    public const string HISTORY_REQUEST_TIME_FORMAT_UTC = "yyyyMMdd-HH:mm:ss";
    /// <summary>
    /// Bar timestamps in history responses carry two spaces between the date and the time, so an
    /// exact parse with this pattern fails on one-space text, and the ticks pattern below fails on
    /// this text.
    /// </summary>
    public const string HISTORY_RESPONSE_TIME_FORMAT = "yyyyMMdd  HH:mm:ss";
    /// <summary>
    /// Single-space variant, kept separate from the response pattern above because the two are not
    /// interchangeable in exact parsing.
    /// </summary>
    public const string HISTORY_TICKS_TIME_FORMAT = "yyyyMMdd HH:mm:ss";
    /// <summary>
    /// Contract month pattern, year and month only, for futures and options expiry months.
    /// </summary>
    public const string CONTRACT_MONTH_FORMAT = "yyyyMM";

    /// <summary>
    /// One-cancels-all group types for Order.OcaType, with values 1 to 3.
    /// </summary>
    public const int OCA_TYPE_CANCEL_ALL = 1;
    public const int OCA_TYPE_REDUCED_BLOCK = 2;
    public const int OCA_TYPE_REDUCED_NO_BLOCK = 3;

    /// <summary>
    /// IBClient - provides methods for interfacing with the TWS/IB Gateway API.
    /// </summary>

    readonly IIBClient instrumentWrapper;
    /// <summary>
    /// Connection for historical bars, historical ticks, head timestamps and trading schedules; the
    /// instrument connection declared just above carries contract details, option parameter
    /// definitions and market rules.
    /// </summary>
    readonly IIBClient iBHistoryWrapper;
    /// <summary>
    /// Connection used only for scanner parameters and scanner subscriptions.
    /// </summary>
    readonly IIBClient scannerWrapper;
    /// <summary>
    /// Connection for accounts, positions, PnL, orders, executions, live market data, depth, news
    /// and current time. It is also the only source of ServerTime.
    /// </summary>
    readonly IIBClient iBMainWrapper;

    /// <summary>
    /// Read from the main connection only; the other three connections do not contribute to this
    /// value.
    /// </summary>
    public string ServerTime => iBMainWrapper.ServerTime;

    /// <summary>
    /// True only when the instrument, history and main connections all report connected. The
    /// scanner connection's state does not affect this value, so it can be true while scanner
    /// requests have no live socket.
    /// </summary>
    public bool Connected => instrumentWrapper.Connected && iBHistoryWrapper.Connected && iBMainWrapper.Connected;
    /// <summary>
    /// Each reply kind is exposed as a settable Action rather than an event. Assigning with =
    /// replaces whatever handler was there, while += on the property combines delegates. When a
    /// property is null, the matching reply is dropped silently.
    /// </summary>
    public Action<IBMessageManagedAccounts>? ManagedAccounts { get; set; }
    public Action<IBMessageUpdateAccountValue>? UpdateAccountValue { get; set; }
    public Action<IBMessageContractDetails>? ContractDetails { get; set; }
    public Action<IBMessageRequestEnd>? ContractDetailsEnd { get; set; }
    public Action<IBMessageNextValidId>? NextValidId { get; set; }
    public Action<IBMessageOrderStatus>? OrderStatus { get; set; }
    public Action<IBMessageOpenOrder>? OpenOrder { get; set; }
    public Action<IBMessageOpenOrderEnd>? OpenOrderEnd { get; set; }
    public Action<IBMessageCompletedOrder>? CompleteOrder { get; set; }
    public Action<IBMessageCompletedOrderEnd>? CompleteOrderEnd { get; set; }
    public Action<IBMessageExecDetails>? ExecDetails { get; set; }
    public Action<IBMessageRequestEnd>? ExecutionDataEnd { get; set; }
    public Action<IBMessageUpdatePortfolio>? UpdatePortfolio { get; set; }
    public Action<IBMessageRequestEnd>? PositionMultiEnd { get; set; }
    public Action<IBMessageTickPrice>? TickPrice { get; set; }
    public Action<IBMessageTickSize>? TickSize { get; set; }
    public Action<IBMessageTickString>? TickString { get; set; }
    public Action<IBMessageTickGeneric>? TickGeneric { get; set; }
    public Action<IBMessageRequestEnd>? TickSnapshotEnd { get; set; }
    public Action<IBMessageTickOptionComputation>? TickOptionComputation { get; set; }
    public Action<IBMessageHistoricalData>? HistoricalData { get; set; }
    public Action<IBMessageHistoricalData>? HistoricalDataUpdate { get; set; }
    public Action<IBMessageHistoricalDataEnd>? HistoricalDataEnd { get; set; }
    public Action<IBMessageHeadTimestamp>? HeadTimestamp { get; set; }
    public Action<IBMessageHistoricalSchedule>? HistoricalSchedule { get; set; }
    public Action<IBMessageUpdateMarketDepth>? UpdateMarketDepth { get; set; }
    public Action<IBMessageUpdateMarketDepthL2>? UpdateMarketDepthL2 { get; set; }
    /// <summary>
    /// All four connections feed this single property, so an error raised here does not by itself
    /// say which socket it came from.
    /// </summary>
    public Action<IBMessageError>? Error { get; set; }
    public Action<IBMessageCommission>? OnCommissionReport { get; set; }
    public Action<IBMessageCurrentTime>? OnCurrentTime { get; set; }

    public Action<IBMessageSecurityDifinitionOptionParameter>? OnSecurityDefinitionOptionParameter { get; set; }
    public Action<IBMessageRequestEnd>? OnSecurityDefinitionOptionParameterEnd { get; set; }
    public Action<IBMessageHistoricalTicks<HistoricalTick>>? HistoricalTicks { get; set; }
    public Action<IBMessageHistoricalTicks<HistoricalTickBidAsk>>? HistoricalTicksBidAsk { get; set; }
    public Action<IBMessageHistoricalTicks<HistoricalTickLast>>? HistoricalTicksLast { get; set; }
    public Action<IBMessageUpdatePnl>? UpdatePnl { get; set; }
    public Action<IBMessageUpdatePnlSingle>? UpdatePnlSingle { get; set; }

    public Action<IBMessageMarketRule>? MarketRule { get; set; }

    public Action<IBMessageNewsProviders>? NewsProviders { get; set; }
    public Action<IBMessageHistoricalNews>? HistoricalNews { get; set; }
    public Action<IBMessageHistoricalNewsEnd>? HistoricalNewsEnd { get; set; }
    public Action<IBMessageNewsArticle>? NewsArticle { get; set; }
    public Action<IBMessageScannerParameters>? ScannerParameters { get; set; }
    public Action<IBMessageScannerData>? ScannerData { get; set; }
    public Action<IBMessageScannerDataEnd>? ScannerDataEnd { get; set; }

    /// <summary>
    /// Creates the four wrappers and wires each one only to the callbacks that its own requests
    /// produce. A reply kind that is not subscribed on a wrapper never reaches this class, so
    /// moving a request to another wrapper also requires subscribing that wrapper to the matching
    /// callbacks.
    /// </summary>
    public IBClient()
    {
        // Every wrapper subscribes Error to the same handler; the other subscriptions on the main
        // wrapper cover account, order, market data, PnL and news replies.
        iBMainWrapper = new IBClientWrapper();
        iBMainWrapper.Error += IBWrapper_Error;
        iBMainWrapper.ManagedAccounts += IBMainWrapper_ManagedAccounts;
        iBMainWrapper.UpdateAccountValue += IBMainWrapper_UpdateAccountValue;
        iBMainWrapper.NextValidId += IBMainWrapper_NextValidId;
        iBMainWrapper.OrderStatus += IBMainWrapper_OrderStatus;
        iBMainWrapper.OpenOrder += IBMainWrapper_OpenOrder;
        iBMainWrapper.OpenOrderEnd += IBMainWrapper_OpenOrderEnd;
        iBMainWrapper.CompleteOrder += IBMainWrapper_CompleteOrder;
        iBMainWrapper.CompleteOrderEnd += IBMainWrapper_CompleteOrderEnd;
        iBMainWrapper.ExecDetails += IBMainWrapper_ExecDetails;
        iBMainWrapper.ExecutionDataEnd += IBMainWrapper_ExecutionDataEnd;
        iBMainWrapper.UpdatePortfolio += IBMainWrapper_UpdatePortfolio;
        iBMainWrapper.PositionMultiEnd += IBMainWrapper_PositionMultiEnd;
        iBMainWrapper.TickPrice += IBMainWrapper_TickPrice;
        iBMainWrapper.TickSize += IBMainWrapper_TickSize;
        iBMainWrapper.TickString += IBMainWrapper_TickString;
        iBMainWrapper.TickGeneric += IBMainWrapper_TickGeneric;
        iBMainWrapper.TickSnapshotEnd += IBMainWrapper_TickSnapshotEnd;
        iBMainWrapper.UpdateMarketDepth += IBMainWrapper_UpdateMarketDepth;
        iBMainWrapper.UpdateMarketDepthL2 += IBMainWrapper_UpdateMarketDepthL2;
        iBMainWrapper.OnCommissionReport += IBMainWrapper_OnCommissionReport;
        iBMainWrapper.OnCurrentTime += IBMainWrapper_OnCurrentTime;
        iBMainWrapper.UpdatePnl += IBMainWrapper_UpdatePnl;
        iBMainWrapper.UpdatePnlSingle += IBMainWrapper_UpdatePnlSingle;
        iBMainWrapper.NewsProviders += IBMainWrapper_NewsProviders;
        iBMainWrapper.HistoricalNews += IBMainWrapper_HistoricalNews;
        iBMainWrapper.HistoricalNewsEnd += IBMainWrapper_HistoricalNewsEnd;
        iBMainWrapper.NewsArticle += IBMainWrapper_NewsArticle;
        iBMainWrapper.TickOptionComputation += IBMainWrapper_TickOptionComputation;

        // The instrument wrapper forwards only option parameter definitions, contract details and
        // market rules besides errors.
        instrumentWrapper = new IBClientWrapper();
        instrumentWrapper.Error += IBWrapper_Error;
        instrumentWrapper.OnSecurityDefinitionOptionParameter += InstrumentWrapper_SecurityDefinitionOptionParameter;
        instrumentWrapper.OnSecurityDefinitionOptionParameterEnd += InstrumentWrapper_SecurityDefinitionOptionParameterEnd;
        instrumentWrapper.ContractDetails += InstrumentWrapper_ContractDetails;
        instrumentWrapper.ContractDetailsEnd += InstrumentWrapper_ContractDetailsEnd;

        instrumentWrapper.MarketRule += InstrumentWrapper_MarketRule;

        // The history wrapper forwards bars, live bar updates, tick history, head timestamps and
        // schedules.
        iBHistoryWrapper = new IBClientWrapper();
        iBHistoryWrapper.Error += IBWrapper_Error;
        iBHistoryWrapper.HistoricalData += IBHistoryWrapper_HistoricalData;
        iBHistoryWrapper.HistoricalDataUpdate += IBHistoryWrapper_HistoricalDataUpdate;
        iBHistoryWrapper.HistoricalDataEnd += IBHistoryWrapper_HistoricalDataEnd;
        iBHistoryWrapper.HistoricalTicks += IBHistoryWrapper_HistoricalTicks;
        iBHistoryWrapper.HistoricalTicksBidAsk += IBHistoryWrapper_HistoricalTicksBidAsk;
        iBHistoryWrapper.HistoricalTicksLast += IBHistoryWrapper_HistoricalTicksLast;
        iBHistoryWrapper.HeadTimestamp += IBHistoryWrapper_HeadTimestamp;
        iBHistoryWrapper.HistoricalSchedule += IBHistoryWrapper_HistoricalSchedule;

        // The scanner wrapper forwards scanner parameters, data and the end marker.
        scannerWrapper = new IBClientWrapper();
        scannerWrapper.Error += IBWrapper_Error;
        scannerWrapper.ScannerParameters += ScannerWrapper_ScannerParameters;
        scannerWrapper.ScannerData += ScannerWrapper_ScannerData;
        scannerWrapper.ScannerDataEnd += ScannerWrapper_ScannerDataEnd;
    }

    /// <summary>
    /// Opens the four connections one after another to the same host and port. Each connection is
    /// given its own fixed client id, 1 for instrument, 0 for main, 2 for history and 3 for
    /// scanner, because the server side treats each socket as a separate client.
    /// </summary>
    public void Connect(string host, int port, int clientId, CancellationToken token)
    {
        // The instrument connection opens first, and the token is checked after each connect. A
        // cancellation therefore leaves the earlier sockets open and the later ones unopened. For
        // example, cancelling during the main connect leaves instrument connected and history
        // unconnected, so Connected stays false.
        instrumentWrapper.Connect(host, port, clientId: 1, token);

        if (token.IsCancellationRequested)
        {
            return;
        }

        // The main connection uses client id 0.
        iBMainWrapper.Connect(host, port, clientId: 0, token);

        if (token.IsCancellationRequested)
        {
            return;
        }

        iBHistoryWrapper.Connect(host, port, clientId: 2, token);

        if (token.IsCancellationRequested)
        {
            return;
        }

        // The scanner connect is last, so no token check follows it.
        scannerWrapper.Connect(host, port, clientId: 3, token);
    }

    /// <summary>
    /// Closes the connection and stops listening for messages.
    /// </summary>
    public void Disconnect()
    {
        // Calls Disconnect on all four wrappers regardless of which ones actually connected, so it
        // also serves to tear down a partly completed Connect.
        iBMainWrapper.Disconnect();
        instrumentWrapper.Disconnect();
        iBHistoryWrapper.Disconnect();
        scannerWrapper.Disconnect();
    }

    public void SetServerLogLevel(int logLevel)
    {
        // Applies one log level to all four connections, because each socket is a separate client
        // session with its own setting on the server.
        iBMainWrapper.SetServerLogLevel(logLevel);
        instrumentWrapper.SetServerLogLevel(logLevel);
        iBHistoryWrapper.SetServerLogLevel(logLevel);
        scannerWrapper.SetServerLogLevel(logLevel);
    }

    /// <summary>
    /// Disconnect runs only while the instrument, history and main connections are all up; if any
    /// one of them is already down, Connected is false and this method does nothing.
    /// </summary>
    public void ConnectionClosed()
    {
        if (Connected == true)
        {
            Disconnect();
        }
    }

    /// <summary>
    /// Detaches exactly the handlers added in the constructor, wrapper by wrapper, so that the
    /// wrappers no longer hold references back to this instance. It does not close any connection;
    /// call Disconnect first if the sockets should be closed.
    /// </summary>
    public void Dispose()
    {
        // The unsubscription order does not matter, but each -= must name the same handler method
        // used in the constructor, otherwise that subscription stays attached.
        iBMainWrapper.Error -= IBWrapper_Error;
        iBMainWrapper.ManagedAccounts -= IBMainWrapper_ManagedAccounts;
        iBMainWrapper.UpdateAccountValue -= IBMainWrapper_UpdateAccountValue;
        iBMainWrapper.NextValidId -= IBMainWrapper_NextValidId;
        iBMainWrapper.OrderStatus -= IBMainWrapper_OrderStatus;
        iBMainWrapper.OpenOrder -= IBMainWrapper_OpenOrder;
        iBMainWrapper.OpenOrderEnd -= IBMainWrapper_OpenOrderEnd;
        iBMainWrapper.CompleteOrder -= IBMainWrapper_CompleteOrder;
        iBMainWrapper.CompleteOrderEnd -= IBMainWrapper_CompleteOrderEnd;
        iBMainWrapper.ExecDetails -= IBMainWrapper_ExecDetails;
        iBMainWrapper.ExecutionDataEnd -= IBMainWrapper_ExecutionDataEnd;
        iBMainWrapper.UpdatePortfolio -= IBMainWrapper_UpdatePortfolio;
        iBMainWrapper.PositionMultiEnd -= IBMainWrapper_PositionMultiEnd;
        iBMainWrapper.TickPrice -= IBMainWrapper_TickPrice;
        iBMainWrapper.TickSize -= IBMainWrapper_TickSize;
        iBMainWrapper.TickString -= IBMainWrapper_TickString;
        iBMainWrapper.TickGeneric -= IBMainWrapper_TickGeneric;
        iBMainWrapper.TickSnapshotEnd -= IBMainWrapper_TickSnapshotEnd;
        iBMainWrapper.UpdateMarketDepth -= IBMainWrapper_UpdateMarketDepth;
        iBMainWrapper.UpdateMarketDepthL2 -= IBMainWrapper_UpdateMarketDepthL2;
        iBMainWrapper.OnCommissionReport -= IBMainWrapper_OnCommissionReport;
        iBMainWrapper.OnCurrentTime -= IBMainWrapper_OnCurrentTime;

        iBMainWrapper.UpdatePnl -= IBMainWrapper_UpdatePnl;
        iBMainWrapper.UpdatePnlSingle -= IBMainWrapper_UpdatePnlSingle;
        iBMainWrapper.NewsProviders -= IBMainWrapper_NewsProviders;
        iBMainWrapper.HistoricalNews -= IBMainWrapper_HistoricalNews;
        iBMainWrapper.HistoricalNewsEnd -= IBMainWrapper_HistoricalNewsEnd;
        iBMainWrapper.NewsArticle -= IBMainWrapper_NewsArticle;
        iBMainWrapper.TickOptionComputation -= IBMainWrapper_TickOptionComputation;

        instrumentWrapper.Error -= IBWrapper_Error;
        instrumentWrapper.OnSecurityDefinitionOptionParameter -= InstrumentWrapper_SecurityDefinitionOptionParameter;
        instrumentWrapper.OnSecurityDefinitionOptionParameterEnd -= InstrumentWrapper_SecurityDefinitionOptionParameterEnd;
        instrumentWrapper.ContractDetails -= InstrumentWrapper_ContractDetails;
        instrumentWrapper.ContractDetailsEnd -= InstrumentWrapper_ContractDetailsEnd;
        instrumentWrapper.MarketRule -= InstrumentWrapper_MarketRule;

        iBHistoryWrapper.Error -= IBWrapper_Error;
        iBHistoryWrapper.HistoricalData -= IBHistoryWrapper_HistoricalData;
        iBHistoryWrapper.HistoricalDataUpdate -= IBHistoryWrapper_HistoricalDataUpdate;
        iBHistoryWrapper.HistoricalDataEnd -= IBHistoryWrapper_HistoricalDataEnd;
        iBHistoryWrapper.HistoricalTicks -= IBHistoryWrapper_HistoricalTicks;
        iBHistoryWrapper.HistoricalTicksBidAsk -= IBHistoryWrapper_HistoricalTicksBidAsk;
        iBHistoryWrapper.HistoricalTicksLast -= IBHistoryWrapper_HistoricalTicksLast;
        iBHistoryWrapper.HeadTimestamp -= IBHistoryWrapper_HeadTimestamp;
        iBHistoryWrapper.HistoricalSchedule -= IBHistoryWrapper_HistoricalSchedule;

        scannerWrapper.Error -= IBWrapper_Error;
        scannerWrapper.ScannerParameters -= ScannerWrapper_ScannerParameters;
        scannerWrapper.ScannerData -= ScannerWrapper_ScannerData;
        scannerWrapper.ScannerDataEnd -= ScannerWrapper_ScannerDataEnd;
    }

    /// <summary>
    /// Starts requests for account updates.
    /// </summary>
    public void RequestAccountUpdates(bool subscribe, string acctCode)
    {
        // Account, position and PnL requests all go over the main connection, whose handlers
        // forward the account value, portfolio and PnL replies.
        iBMainWrapper.RequestAccountUpdates(subscribe, acctCode);
    }

    /// <summary>
    /// Requests positions (for all accounts) that user has. 
    /// If there are no logged accounts then no data is received
    /// </summary>
    public void RequestPositions()
    {
        iBMainWrapper.RequestPositions();
    }

    public void RequestAccountUpdatesMulti(int reqId, bool ledgerAndNLV, string acctCode)
    {
        iBMainWrapper.RequestAccountUpdatesMulti(reqId, ledgerAndNLV, acctCode);
    }

    public void RequestPositionsMulti(int reqId, string accountCode)
    {
        iBMainWrapper.RequestPositionsMulti(reqId, accountCode);
    }

    /// <summary>
    /// Call this function to start receiving PnL updates for the account
    /// </summary>
    public void RequestPnl(int reqId, string accountCode)
    {
        iBMainWrapper.RequestPnl(reqId, accountCode);
    }

    /// <summary>
    /// Call this function to cancel subscription for PnL updates for the account
    /// </summary>
    public void CancelPnl(int reqId)
    {
        iBMainWrapper.CancelPnl(reqId);
    }

    /// <summary>
    /// Call this function to start receiving PnL updates for a single position
    /// </summary>
    public void RequestPnlSingle(int reqId, string account, int conId)
    {
        iBMainWrapper.RequestPnlSingle(reqId, account, conId);
    }

    /// <summary>
    /// Call this function to cancel subscription for PnL updates for a single position
    /// </summary>
    public void CancelPnlSingle(int reqId)
    {
        iBMainWrapper.CancelPnlSingle(reqId);
    }

    /// <summary>
    /// Cancels the positions request
    /// </summary>
    public void CancelPositionsMulty(int reqId)
    {
        iBMainWrapper.CancelPositionsMulty(reqId);
    }

    /// <summary>
    /// Requests contract information
    /// This method will provide all the contracts matching the contract provided. 
    /// It can also be used to retrieve complete options and futures chains. 
    /// </summary>
    public void RequestContractDetails(int reqId, Contract contract)
    {
        // Sent over the instrument connection because only that wrapper forwards ContractDetails
        // and ContractDetailsEnd; the same request sent over the main connection would have its
        // replies dropped.
        instrumentWrapper.RequestContractDetails(reqId, contract);
    }

    public void RequestIds(int numIds)
    {
        // Order id requests go over the main connection, and the resulting id arrives through
        // NextValidId on that same connection.
        iBMainWrapper.RequestIds(numIds);
    }

    public void PlaceOrder(int id, Contract contract, Order order)
    {
        // Orders are placed over the main connection, which uses client id 0; order status, open
        // order and execution replies come back through the main handlers.
        iBMainWrapper.PlaceOrder(id, contract, order);
    }

    public void CancelOrder(int orderId, OrderCancel orderCancel)
    {
        iBMainWrapper.CancelOrder(orderId, orderCancel);
    }

    public void RequestHistoricalData(int tickerId,
        Contract contract,
        string endDateTime,
        string durationString,
        string barSizeSetting,
        string whatToShow,
        int useRTH,
        bool keepUpToDate)
    {
        // All history requests go over the history connection. When keepUpToDate is true, the
        // later bar updates arrive through HistoricalDataUpdate, while the initial bars come
        // through HistoricalData and close with HistoricalDataEnd.
        iBHistoryWrapper.RequestHistoricalData(tickerId,
            contract,
            endDateTime,
            durationString,
            barSizeSetting,
            whatToShow,
            useRTH,
            keepUpToDate);
    }

    public void CancelHistoricalData(int requestId)
    {
        // The cancellation must go over the same history connection as the request, since the
        // request id belongs to that connection's session.
        iBHistoryWrapper.CancelHistoricalData(requestId);
    }

    public void RequestMarketData(int tickerId, Contract contract, string genericTickList, bool snapshot)
    {
        // Live quotes are requested over the main connection and return through TickPrice,
        // TickSize, TickString and TickGeneric; a snapshot request also ends with TickSnapshotEnd.
        iBMainWrapper.RequestMarketData(tickerId, contract, genericTickList, snapshot);
    }

    public void CancelMarketData(int tickerId)
    {
        iBMainWrapper.CancelMarketData(tickerId);
    }

    public void RequestMarketDepth(int tickerId, Contract contract, int numRows, bool isSmartMarketDepth)
    {
        // The isSmartMarketDepth flag has to match between the request and the matching
        // CancelMarketDepth call.
        iBMainWrapper.RequestMarketDepth(tickerId, contract, numRows, isSmartMarketDepth);
    }

    public void CancelMarketDepth(int tickerId, bool isSmartMarketDepth)
    {
        iBMainWrapper.CancelMarketDepth(tickerId, isSmartMarketDepth);
    }

    /// <summary>
    /// For the default parameter filter - all fields are "" empty
    /// </summary>
    public void RequestExecutions(int reqId, ExecutionFilter filter)
    {
        // Execution details come back through ExecDetails for each fill, followed by
        // ExecutionDataEnd for this reqId.
        iBMainWrapper.RequestExecutions(reqId, filter);
    }

    public void ReqAutoOpenOrders(bool autoBind)
    {
        iBMainWrapper.ReqAutoOpenOrders(autoBind);
    }

    public void ReqMarketDataType(int marketDataType)
    {
        iBMainWrapper.ReqMarketDataType(marketDataType);
    }

    public void ReqAllOpenOrders()
    {
        iBMainWrapper.ReqAllOpenOrders();
    }

    public void ReqCompletedOrders(bool apiOnly)
    {
        iBMainWrapper.ReqCompletedOrders(apiOnly);
    }

    public void ReqCurrentTime()
    {
        iBMainWrapper.ReqCurrentTime();
    }

    public void ReqSecDefOptParams(int reqId, string underlyingSymbol, string futFopExchange, string underlyingSecType, int underlyingConId)
    {
        // Option chain parameters are requested over the instrument connection, and the replies
        // come through OnSecurityDefinitionOptionParameter, closed by
        // OnSecurityDefinitionOptionParameterEnd.
        instrumentWrapper.ReqSecDefOptParams(reqId, underlyingSymbol, futFopExchange, underlyingSecType, underlyingConId);
    }

    public void ReqExerciseOption(int tickerId, Contract contract, int exerciseAction, int exerciseQuantity, string account, int ovrd, string manualOrderTime, string customerAccount, bool professionalCustomer)
    {
        iBMainWrapper.ReqExerciseOption(tickerId, contract, exerciseAction, exerciseQuantity, account, ovrd, manualOrderTime, customerAccount, professionalCustomer);
    }

    /// <summary>
    /// historical ticks can be requested using a number or a time range, but not both at the same time
    /// set the time you want to start(or end) taking ticks in wshe startDateTime or endDateTime. Set the
    /// other one to an empty string.if startDateTime is set, you will receive ticks after that time, if 
    /// endDateTime is set, you will receive ticks prior to that time
    /// </summary>
    public void ReqHistoricalTicks(int reqId, Contract contract,
        string startDateTime, string endDateTime, int numberOfTicks,
        string whatToShow, int useRth, bool ignoreSize, List<TagValue> miscOptions)
    {
        // Tick history goes over the history connection; depending on whatToShow, the reply
        // arrives through HistoricalTicks, HistoricalTicksBidAsk or HistoricalTicksLast.
        iBHistoryWrapper.ReqHistoricalTicks(reqId, contract, startDateTime, endDateTime, numberOfTicks, whatToShow, useRth, ignoreSize, miscOptions);
    }

    public void RequestAccountSummury(int reqId, string group, string tags)
    {
        iBMainWrapper.RequestAccountSummury(reqId, group, tags);
    }

    public void RequestMarketRule(int marketRuleId)
    {
        // Market rules are fetched over the instrument connection, and the reply comes through
        // MarketRule.
        instrumentWrapper.RequestMarketRule(marketRuleId);
    }

    public void RequestNewsProviders()
    {
        // News providers, headlines and articles all use the main connection, matching the news
        // handlers subscribed on it.
        iBMainWrapper.RequestNewsProviders();
    }

    public void RequestHistoricalNewsHeadlines(int requestId, int conId, string providerCodes, string startDateTime, string endDateTime, int totalResults)
    {
        iBMainWrapper.RequestHistoricalNewsHeadlines(requestId, conId, providerCodes, startDateTime, endDateTime, totalResults);
    }

    public void RequestNewsArticle(int requestId, string providerCode, string articleId, List<TagValue> newsArticleOptions)
    {
        iBMainWrapper.RequestNewsArticle(requestId, providerCode, articleId, newsArticleOptions);
    }

    #region scanner

    public void ReqScannerParameters()
    {
        // Scanner requests use a dedicated connection, so scanner traffic does not share a socket
        // with order or history traffic.
        scannerWrapper.ReqScannerParameters();
    }

    public void ReqScannerSubscription(int reqId, ScannerSubscription subscription, List<TagValue> scannerSubscriptionOptions, List<TagValue> scannerSubscriptionFilterOptions)
    {
        // Results arrive through ScannerData and are closed by ScannerDataEnd for this reqId.
        scannerWrapper.ReqScannerSubscription(reqId, subscription, scannerSubscriptionOptions, scannerSubscriptionFilterOptions);
    }

    #endregion

    public void ReqHeadTimestamp(int tickerId, Contract contract, string whatToShow, int useRTH, int formatDate)
    {
        // Head timestamp requests share the history connection with bar and tick history.
        iBHistoryWrapper.ReqHeadTimestamp(tickerId, contract, whatToShow, useRTH, formatDate);
    }

    #region Wrapped Method Event Handlers

    /// <summary>
    /// Shared by all four wrappers, so errors from every connection reach the same Error property.
    /// </summary>
    void IBWrapper_Error(IBMessageError args)
    {
        Error?.Invoke(args);
    }

    /// <summary>
    /// Processes the list of managed accounts received from IB API.
    /// </summary>
    public void IBMainWrapper_ManagedAccounts(IBMessageManagedAccounts args)
    {
        // Each forwarding handler reads the property at call time, so a handler assigned after
        // Connect still receives later replies, and a null property simply discards the message.
        // The public handlers can also be called directly, which raises the property as if the
        // reply had come from the wrapper.
        ManagedAccounts?.Invoke(args);
    }

    /// <summary>
    /// Processes account value updates.
    /// </summary>
    public void IBMainWrapper_UpdateAccountValue(IBMessageUpdateAccountValue args)
    {
        UpdateAccountValue?.Invoke(args);
    }

    public void IBMainWrapper_NextValidId(IBMessageNextValidId args)
    {
        NextValidId?.Invoke(args);
    }

    public void IBMainWrapper_OrderStatus(IBMessageOrderStatus args)
    {
        OrderStatus?.Invoke(args);
    }

    public void IBMainWrapper_OpenOrder(IBMessageOpenOrder args)
    {
        OpenOrder?.Invoke(args);
    }

    /// <summary>
    /// The end marker is passed on unchanged, so consumers rely on it to know that the open order
    /// list for the request is complete.
    /// </summary>
    public void IBMainWrapper_OpenOrderEnd(IBMessageOpenOrderEnd e)
    {
        OpenOrderEnd?.Invoke(e);
    }

    public void IBMainWrapper_CompleteOrder(IBMessageCompletedOrder args)
    {
        CompleteOrder?.Invoke(args);
    }

    public void IBMainWrapper_CompleteOrderEnd(IBMessageCompletedOrderEnd e)
    {
        CompleteOrderEnd?.Invoke(e);
    }

    public void IBMainWrapper_ExecDetails(IBMessageExecDetails args)
    {
        ExecDetails?.Invoke(args);
    }

    /// <summary>
    /// Indicates end of executions list
    /// </summary>
    public void IBMainWrapper_ExecutionDataEnd(IBMessageRequestEnd args)
    {
        ExecutionDataEnd?.Invoke(args);
    }

    public void IBMainWrapper_UpdatePortfolio(IBMessageUpdatePortfolio args)
    {
        UpdatePortfolio?.Invoke(args);
    }

    /// <summary>
    /// Positions multi results end with this marker on the main connection.
    /// </summary>
    void IBMainWrapper_PositionMultiEnd(IBMessageRequestEnd args)
    {
        PositionMultiEnd?.Invoke(args);
    }

    public void IBMainWrapper_TickPrice(IBMessageTickPrice args)
    {
        TickPrice?.Invoke(args);
    }

    public void IBMainWrapper_TickSize(IBMessageTickSize args)
    {
        TickSize?.Invoke(args);
    }

    void IBMainWrapper_TickString(IBMessageTickString obj)
    {
        TickString?.Invoke(obj);
    }

    public void IBMainWrapper_TickGeneric(IBMessageTickGeneric args)
    {
        TickGeneric?.Invoke(args);
    }

    public void IBMainWrapper_TickSnapshotEnd(IBMessageRequestEnd args)
    {
        // Marks the end of a snapshot request started with snapshot set to true.
        TickSnapshotEnd?.Invoke(args);
    }

    public void IBMainWrapper_UpdateMarketDepth(IBMessageUpdateMarketDepth args)
    {
        UpdateMarketDepth?.Invoke(args);
    }

    public void IBMainWrapper_UpdateMarketDepthL2(IBMessageUpdateMarketDepthL2 args)
    {
        UpdateMarketDepthL2?.Invoke(args);
    }

    public void IBMainWrapper_OnCommissionReport(IBMessageCommission args)
    {
        OnCommissionReport?.Invoke(args);
    }

    public void IBMainWrapper_OnCurrentTime(IBMessageCurrentTime args)
    {
        OnCurrentTime?.Invoke(args);
    }

    void IBMainWrapper_UpdatePnl(IBMessageUpdatePnl e)
    {
        UpdatePnl?.Invoke(e);
    }

    void IBMainWrapper_UpdatePnlSingle(IBMessageUpdatePnlSingle e)
    {
        UpdatePnlSingle?.Invoke(e);
    }

    void IBMainWrapper_NewsProviders(IBMessageNewsProviders e)
    {
        NewsProviders?.Invoke(e);
    }

    void IBMainWrapper_HistoricalNews(IBMessageHistoricalNews e)
    {
        HistoricalNews?.Invoke(e);
    }

    void IBMainWrapper_HistoricalNewsEnd(IBMessageHistoricalNewsEnd e)
    {
        HistoricalNewsEnd?.Invoke(e);
    }

    void IBMainWrapper_NewsArticle(IBMessageNewsArticle e)
    {
        NewsArticle?.Invoke(e);
    }

    void IBMainWrapper_TickOptionComputation(IBMessageTickOptionComputation e)
    {
        // Option greeks arrive on the main connection together with the other tick callbacks for
        // the same ticker id.
        TickOptionComputation?.Invoke(e);
    }

    void InstrumentWrapper_SecurityDefinitionOptionParameter(IBMessageSecurityDifinitionOptionParameter args)
    {
        // Runs once for each exchange or trading class in an option chain reply, before the
        // matching end message.
        OnSecurityDefinitionOptionParameter?.Invoke(args);
    }

    void InstrumentWrapper_SecurityDefinitionOptionParameterEnd(IBMessageRequestEnd args)
    {
        OnSecurityDefinitionOptionParameterEnd?.Invoke(args);
    }

    void InstrumentWrapper_ContractDetails(IBMessageContractDetails args)
    {
        ContractDetails?.Invoke(args);
    }

    void InstrumentWrapper_ContractDetailsEnd(IBMessageRequestEnd args)
    {
        // Signals that every ContractDetails reply for the request id has been delivered;
        // consumers that collect matches should complete on this, since a search can return zero
        // or many contracts.
        ContractDetailsEnd?.Invoke(args);
    }

    void InstrumentWrapper_MarketRule(IBMessageMarketRule e)
    {
        MarketRule?.Invoke(e);
    }

    void IBHistoryWrapper_HistoricalData(IBMessageHistoricalData args)
    {
        // Delivers one bar per call for the request id; HistoricalDataEnd follows when the initial
        // batch is complete.
        HistoricalData?.Invoke(args);
    }

    void IBHistoryWrapper_HistoricalDataUpdate(IBMessageHistoricalData args)
    {
        // Raised only for requests made with keepUpToDate set to true.
        HistoricalDataUpdate?.Invoke(args);
    }

    void IBHistoryWrapper_HistoricalDataEnd(IBMessageHistoricalDataEnd args)
    {
        HistoricalDataEnd?.Invoke(args);
    }

    void IBHistoryWrapper_HistoricalTicks(IBMessageHistoricalTicks<HistoricalTick> e)
    {
        // Each of the three tick handlers carries a different tick type, so a consumer has to
        // subscribe to the one matching its whatToShow value.
        HistoricalTicks?.Invoke(e);
    }

    void IBHistoryWrapper_HistoricalTicksBidAsk(IBMessageHistoricalTicks<HistoricalTickBidAsk> e)
    {
        HistoricalTicksBidAsk?.Invoke(e);
    }

    void IBHistoryWrapper_HistoricalTicksLast(IBMessageHistoricalTicks<HistoricalTickLast> e)
    {
        HistoricalTicksLast?.Invoke(e);
    }

    void IBHistoryWrapper_HeadTimestamp(IBMessageHeadTimestamp e)
    {
        // Delivers the earliest available data time for a ReqHeadTimestamp request.
        HeadTimestamp?.Invoke(e);
    }

    void IBHistoryWrapper_HistoricalSchedule(IBMessageHistoricalSchedule e)
    {
        HistoricalSchedule?.Invoke(e);
    }

    void ScannerWrapper_ScannerParameters(IBMessageScannerParameters obj)
    {
        // Reply to ReqScannerParameters, which lists the scanner options available on the server.
        ScannerParameters?.Invoke(obj);
    }

    void ScannerWrapper_ScannerData(IBMessageScannerData obj)
    {
        ScannerData?.Invoke(obj);
    }

    void ScannerWrapper_ScannerDataEnd(IBMessageScannerDataEnd obj)
    {
        // Marks the end of one scanner result set for the subscription's request id.
        ScannerDataEnd?.Invoke(obj);
    }

    #endregion
}
