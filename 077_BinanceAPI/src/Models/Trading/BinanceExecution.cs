namespace BinanceAPI.Models.Trading;

/// <summary>
/// An order event of the user-data stream (executionReport, ORDER_TRADE_UPDATE, ALGO_UPDATE,
/// CONDITIONAL_ORDER_TRADE_UPDATE): the order as it stands plus what this event did to it.
/// Read by BinanceExecutionJsonConverter.
/// </summary>
public class BinanceExecution : BinanceOrder
{
    public string ExecutionType { get; set; }
    public long TradeId { get; set; }
    public long TransactionTime { get; set; }
    public decimal CommissionAmount { get; set; }
    public string CommissionAsset { get; set; }
    public string RejectReason { get; set; }
    public decimal LastExecutedPrice { get; set; }
    public decimal LastExecutedQuantity { get; set; }
    public decimal LastQuoteAssetTransactedQuantity { get; set; }
    public bool IsInOrderBook { get; set; }
    public bool IsMakerSide { get; set; }
    public decimal RealizedProfit { get; set; }
    /// <summary>
    /// The "fs" field: which account route (e.g. UM, CM) a portfolio-margin event belongs to.
    /// </summary>
    public string EventsRoute { get; set; }

    public override string ToString() => $"{base.ToString()} | {ExecutionType}";
}
