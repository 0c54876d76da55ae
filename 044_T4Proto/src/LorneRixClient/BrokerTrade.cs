/*
 * Copies an order's state into a trade record, using the order id as the trade id.
 */
using TradingPlatform.BusinessLayer;

namespace LorneRixClient;

internal class BrokerTrade : BrokerItem
{
    /// <summary>
    /// Price is null unless a trade update was the last thing to write it on the order.
    /// </summary>
    public BrokerTrade(BrokerOrder order)
    {
        AccountId = order.AccountId;
        SymbolId = order.SymbolId;
        TradeId = order.OrderId;
        OrderId = order.OrderId;
        Price = order.Price;
        Side = order.Side;
        OrderTypeId = order.OrderTypeId;
        DateTime = order.LastUpdateTime;
    }

    public string AccountId { get; set; }
    public string SymbolId { get; set; }
    public string TradeId { get; set; }
    public string OrderId { get; set; }
    public double? Price { get; set; }
    public Side Side { get; set; }
    public string OrderTypeId { get; set; }
    /// <summary>
    /// The constructor sets neither Quantity nor PNL, so they stay 0 and null until assigned.
    /// </summary>
    public double Quantity { get; set; }
    public DateTime DateTime { get; set; }
    public double? PNL { get; set; }
}
