// The request surface IIBClient joins (from IBClient/IBClientWrapper's request methods).
using IBApi;

namespace InteractiveBrokersVendor;

interface IIBClientRequests
{
    void RequestAccountUpdates(bool subscribe, string acctCode);
    void RequestPositions();
    void RequestAccountUpdatesMulti(int reqId, bool ledgerAndNLV, string acctCode);
    void RequestPositionsMulti(int reqId, string accountCode);
    void RequestPnl(int reqId, string accountCode);
    void CancelPnl(int reqId);
    void RequestPnlSingle(int reqId, string account, int conId);
    void CancelPnlSingle(int reqId);
    void CancelPositionsMulty(int reqId);
    void RequestContractDetails(int reqId, Contract contract);
    void RequestIds(int numIds);
    void PlaceOrder(int id, Contract contract, Order order);
    void CancelOrder(int orderId, OrderCancel orderCancel);
    void RequestHistoricalData(int tickerId, Contract contract, string endDateTime, string durationString, string barSizeSetting, string whatToShow, int useRTH, bool keepUpToDate);
    void CancelHistoricalData(int requestId);
    void RequestMarketData(int tickerId, Contract contract, string genericTickList, bool snapshot);
    void CancelMarketData(int tickerId);
    void RequestMarketDepth(int tickerId, Contract contract, int numRows, bool isSmartMarketDepth);
    void CancelMarketDepth(int tickerId, bool isSmartMarketDepth);
    void RequestExecutions(int reqId, ExecutionFilter filter);
    void ReqAutoOpenOrders(bool autoBind);
    void ReqMarketDataType(int marketDataType);
    void ReqAllOpenOrders();
    void ReqCompletedOrders(bool apiOnly);
    void ReqCurrentTime();
    void ReqSecDefOptParams(int reqId, string underlyingSymbol, string futFopExchange, string underlyingSecType, int underlyingConId);
    void ReqExerciseOption(int tickerId, Contract contract, int exerciseAction, int exerciseQuantity, string account, int ovrd, string manualOrderTime, string customerAccount, bool professionalCustomer);
    void ReqHistoricalTicks(int reqId, Contract contract, string startDateTime, string endDateTime, int numberOfTicks, string whatToShow, int useRth, bool ignoreSize, List<TagValue> miscOptions);
    void RequestAccountSummury(int reqId, string group, string tags);
    void RequestMarketRule(int marketRuleId);
    void RequestNewsProviders();
    void RequestHistoricalNewsHeadlines(int requestId, int conId, string providerCodes, string startDateTime, string endDateTime, int totalResults);
    void RequestNewsArticle(int requestId, string providerCode, string articleId, List<TagValue> newsArticleOptions);
    void ReqScannerParameters();
    void ReqScannerSubscription(int reqId, ScannerSubscription subscription, List<TagValue> scannerSubscriptionOptions, List<TagValue> scannerSubscriptionFilterOptions);
    void ReqHeadTimestamp(int tickerId, Contract contract, string whatToShow, int useRTH, int formatDate);
}
