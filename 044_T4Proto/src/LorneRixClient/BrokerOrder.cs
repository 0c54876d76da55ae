/*
 * Keeps one order's state as routing updates arrive. The full update overload sets every field and
 * clears Price. The status and trade overloads each change only their own subset, so other fields
 * keep the values from the last full update. LinkedOrders is assigned only by the full update, and
 * HasSlTp reads it, so a full update must be applied first. Utilize turns the underscore-joined
 * linked-order text into an array of ids.
 */
using TradingPlatform.BusinessLayer;
using LorneRix;
using LorneRix.API.REST.Contracts;
using static LorneRixClient.Placeholders;

namespace LorneRixClient;

/// <summary>
/// Order state, filled from order routing updates.
/// Supports granular updates via WriteFromUpdate() overloads for Full, Status, and Trade events.
/// </summary>
internal class BrokerOrder : BrokerItem
{
    public string AccountId { get; set; }
    public string OrderId { get; set; }
    public string InternalOrdersGroupId { get; set; }
    public string OrdersGroupId { get; set; }
    public string[] LinkedOrders { get; private set; }
    public string SymbolId { get; set; }
    public OrderStatus OrderStatus { get; set; }
    public string OrderTypeId { get; set; }
    public Side Side { get; set; }
    public double TotalQuantity { get; set; }
    public double FilledQuantity { get; set; }
    public DateTime LastUpdateTime { get; set; }
    public double? Price { get; set; }
    public double? LimitPrice { get; set; }
    public double? StopPrice { get; set; }
    public string OriginalStatus { get; set; }
    public TimeInForce TimeInForce { get; set; }
    public string Tag { get; set; }
    public double? TakeProfit { get; set; }
    public double? StopLoss { get; set; }
    public string TakeOrderId { get; set; }
    public string StopOrderId { get; set; }

    // Derived properties
    public bool HasSlTp => LinkedOrders.Length > 1;
    /// <summary>
    /// Each WriteFromUpdate overload overwrites OriginalStatus with the incoming status text.
    /// </summary>
    public bool IsHistorical => OriginalStatus == noPropertyPlaceholder;

    /// <summary>
    /// Granular update: full order state.
    /// </summary>
    internal void WriteFromUpdate(T4Proto.V1.Orderrouting.OrderUpdate order)
    {
        // The result becomes SymbolId below, so the order and its positions share the symbol key.
        var symbolId = MarketDefinition.낿(order.ExchangeId, order.ContractId, order.MarketId);

        AccountId = order.AccountId;
        OrderId = order.UniqueId;
        InternalOrdersGroupId = order.ExecutingGroupId;
        // An empty or null OrdersLinked gives an empty array rather than null.
        LinkedOrders = Utilize(order.OrdersLinked);
        SymbolId = symbolId;
        OrderStatus = ValvatixTypeConverters.낿(order.Status, order.Change);
        OrderTypeId = ValvatixTypeConverters.낿(order.PriceType);
        // Any value other than Buy maps to Sell.
        Side = order.BuySell == T4Proto.V1.Common.BuySell.Buy ? Side.Buy : Side.Sell;
        TotalQuantity = order.CurrentVolume;
        FilledQuantity = order.TotalFillVolume;
        LastUpdateTime = ValvatixTimeUtil.ProtobufTimestampToUTC(order.Time);
        // Only a trade update sets a fill price, so a full snapshot clears any earlier one.
        Price = null;
        // The pattern match leaves LimitPrice null whenever ToDecimal yields no value. The stop
        // price below follows the same rule.
        LimitPrice = ValvatixConverters.ToDecimal(order.CurrentLimitPrice) is { } lp ? (double)lp : (double?)null;
        StopPrice = ValvatixConverters.ToDecimal(order.CurrentStopPrice) is { } sp ? (double)sp : (double?)null;
        OriginalStatus = order.Status.ToString();
        TimeInForce = ValvatixTypeConverters.낿(order.TimeType);
        Tag = order.Tag;
    }

    /// <summary>
    /// Granular update: status change only.
    /// </summary>
    internal void WriteFromUpdate(T4Proto.V1.Orderrouting.OrderUpdateStatus order)
    {
        // Quantities are split between update types: this one changes only TotalQuantity, and the
        // trade update changes only FilledQuantity.
        OrderStatus = ValvatixTypeConverters.낿(order.Status, order.Change);
        TotalQuantity = order.CurrentVolume;
        LastUpdateTime = ValvatixTimeUtil.ProtobufTimestampToUTC(order.Time);
        LimitPrice = ValvatixConverters.ToDecimal(order.CurrentLimitPrice) is { } lp ? (double)lp : (double?)null;
        StopPrice = ValvatixConverters.ToDecimal(order.CurrentStopPrice) is { } sp ? (double)sp : (double?)null;
        OriginalStatus = order.Status.ToString();
    }

    /// <summary>
    /// Granular update: fill/trade execution.
    /// </summary>
    internal void WriteFromUpdate(T4Proto.V1.Orderrouting.OrderUpdateTrade order)
    {
        OrderStatus = ValvatixTypeConverters.낿(order.Status, order.Change);
        FilledQuantity = order.TotalFillVolume;
        LastUpdateTime = ValvatixTimeUtil.ProtobufTimestampToUTC(order.Time);
        // The trade's price is stored in Price, which BrokerTrade copies.
        Price = (double)ValvatixConverters.ToDecimal(order.Price)!;
        OriginalStatus = order.Status.ToString();
    }

    /// <summary>
    /// Splits on '_' and drops empty pieces. For example, "a__b_" gives ["a", "b"].
    /// </summary>
    public string[] Utilize(string input)
    {
        if (string.IsNullOrEmpty(input))
            return new string[0];

        return input.Split(new[] { '_' }, StringSplitOptions.RemoveEmptyEntries);
    }
}
