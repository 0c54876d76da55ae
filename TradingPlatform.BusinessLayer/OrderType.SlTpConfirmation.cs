namespace TradingPlatform.BusinessLayer;

public abstract partial class OrderType
{
    /// <summary>
    /// The stop-loss and take-profit part of an order confirmation, e.g. "SL: 1.1 TP: 1.3" (prices with the symbol's
    /// precision, offsets in ticks); empty when the order has neither.
    /// </summary>
    public static string GetSLTPComfirmMessage(OrderRequestParameters parameters)
    {
        var parts = new List<string>();
        foreach (var holder in parameters.StopLossItems.Concat(parameters.TakeProfitItems))
        {
            var price = holder.PriceMeasurement == PriceMeasurement.Offset
                ? $"{holder.Price} ticks"
                : parameters.Symbol?.FormatPrice(holder.Price) ?? holder.Price.ToString(System.Globalization.CultureInfo.InvariantCulture);
            parts.Add($"{(holder.Type == CloseOrderType.StopLoss ? (holder.IsTrailing ? "TrSL" : "SL") : "TP")}: {price}");
        }
        return string.Join(" ", parts);
    }
}
