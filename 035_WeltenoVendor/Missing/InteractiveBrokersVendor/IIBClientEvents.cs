// The event surface IIBClient joins: one settable callback per gateway message kind (from IBClient/IBClientWrapper).
using IBApi;

namespace InteractiveBrokersVendor;

interface IIBClientEvents
{
    Action<IBMessageManagedAccounts>? ManagedAccounts { get; set; }
    Action<IBMessageUpdateAccountValue>? UpdateAccountValue { get; set; }
    Action<IBMessageContractDetails>? ContractDetails { get; set; }
    Action<IBMessageRequestEnd>? ContractDetailsEnd { get; set; }
    Action<IBMessageNextValidId>? NextValidId { get; set; }
    Action<IBMessageOrderStatus>? OrderStatus { get; set; }
    Action<IBMessageOpenOrder>? OpenOrder { get; set; }
    Action<IBMessageOpenOrderEnd>? OpenOrderEnd { get; set; }
    Action<IBMessageCompletedOrder>? CompleteOrder { get; set; }
    Action<IBMessageCompletedOrderEnd>? CompleteOrderEnd { get; set; }
    Action<IBMessageExecDetails>? ExecDetails { get; set; }
    Action<IBMessageRequestEnd>? ExecutionDataEnd { get; set; }
    Action<IBMessageUpdatePortfolio>? UpdatePortfolio { get; set; }
    Action<IBMessageRequestEnd>? PositionMultiEnd { get; set; }
    Action<IBMessageTickPrice>? TickPrice { get; set; }
    Action<IBMessageTickSize>? TickSize { get; set; }
    Action<IBMessageTickString>? TickString { get; set; }
    Action<IBMessageTickGeneric>? TickGeneric { get; set; }
    Action<IBMessageRequestEnd>? TickSnapshotEnd { get; set; }
    Action<IBMessageTickOptionComputation>? TickOptionComputation { get; set; }
    Action<IBMessageHistoricalData>? HistoricalData { get; set; }
    Action<IBMessageHistoricalData>? HistoricalDataUpdate { get; set; }
    Action<IBMessageHistoricalDataEnd>? HistoricalDataEnd { get; set; }
    Action<IBMessageHeadTimestamp>? HeadTimestamp { get; set; }
    Action<IBMessageHistoricalSchedule>? HistoricalSchedule { get; set; }
    Action<IBMessageUpdateMarketDepth>? UpdateMarketDepth { get; set; }
    Action<IBMessageUpdateMarketDepthL2>? UpdateMarketDepthL2 { get; set; }
    Action<IBMessageError>? Error { get; set; }
    Action<IBMessageCommission>? OnCommissionReport { get; set; }
    Action<IBMessageCurrentTime>? OnCurrentTime { get; set; }
    Action<IBMessageSecurityDifinitionOptionParameter>? OnSecurityDefinitionOptionParameter { get; set; }
    Action<IBMessageRequestEnd>? OnSecurityDefinitionOptionParameterEnd { get; set; }
    Action<IBMessageHistoricalTicks<HistoricalTick>>? HistoricalTicks { get; set; }
    Action<IBMessageHistoricalTicks<HistoricalTickBidAsk>>? HistoricalTicksBidAsk { get; set; }
    Action<IBMessageHistoricalTicks<HistoricalTickLast>>? HistoricalTicksLast { get; set; }
    Action<IBMessageUpdatePnl>? UpdatePnl { get; set; }
    Action<IBMessageUpdatePnlSingle>? UpdatePnlSingle { get; set; }
    Action<IBMessageMarketRule>? MarketRule { get; set; }
    Action<IBMessageNewsProviders>? NewsProviders { get; set; }
    Action<IBMessageHistoricalNews>? HistoricalNews { get; set; }
    Action<IBMessageHistoricalNewsEnd>? HistoricalNewsEnd { get; set; }
    Action<IBMessageNewsArticle>? NewsArticle { get; set; }
    Action<IBMessageScannerParameters>? ScannerParameters { get; set; }
    Action<IBMessageScannerData>? ScannerData { get; set; }
    Action<IBMessageScannerDataEnd>? ScannerDataEnd { get; set; }
}
