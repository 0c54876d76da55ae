namespace BinanceAPI.Models.Trading;

/// <summary>
/// An order as the REST calls return it (spot, margin, futures, algo and portfolio-margin replies).
/// Read by BinanceOrderJsonConverter, which accepts the different key names of those replies.
/// Code and Message are set when a batch reply carries an error in place of the order.
/// </summary>
public class BinanceOrder : BinanceResult, IBinanceUniqueObject
{
    public string Symbol { get; set; }
    public long OrderId { get; set; }
    public int OrderListId { get; set; }
    public string ClientOrderId { get; set; }
    public string OriginalClientOrderId { get; set; }
    public decimal Price { get; set; }
    public decimal AveragePrice { get; set; }
    public decimal OriginQuantity { get; set; }
    public decimal ExecutedQuantity { get; set; }
    public decimal CumulativeQuoteQuantity { get; set; }
    public string Status { get; set; }
    public string TimeInForce { get; set; }
    public string OrderType { get; set; }
    public string Side { get; set; }
    public decimal StopPrice { get; set; }
    public decimal IcebergQuantity { get; set; }
    public long Time { get; set; }
    public long UpdateTime { get; set; }
    public long TriggerTime { get; set; }
    public bool IsWorking { get; set; }
    public decimal OriginQuoteOrderQuantity { get; set; }
    public decimal ActivationPrice { get; set; }
    public decimal CallbackRate { get; set; }
    public bool ClosePosition { get; set; }
    public string PositionSide { get; set; }
    public bool ReduceOnly { get; set; }
    public string WorkingType { get; set; }
    public bool? IsIsolated { get; set; }
    public long? TrailingDelta { get; set; }
    public long? GoodTillDate { get; set; }

    /// <summary>
    /// The order id is the order's unique id (with its symbol).
    /// </summary>
    public long Id => OrderId;

    public override string ToString() => $"{Symbol} | {OrderId} | {Side} {OrderType} {OriginQuantity} @ {Price} | {Status}";
}
