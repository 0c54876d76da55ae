namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A stop-loss or take-profit attached to an order: its price (or offset in ticks from the order's price), whether it
/// trails, and the quantity it closes (NaN: the order's whole quantity).
/// </summary>
public partial class SlTpHolder
{
    public CloseOrderType Type { get; set; }
    public double Price { get; set; }
    public PriceMeasurement PriceMeasurement { get; set; }
    public bool IsTrailing { get; set; }
    public double Quantity { get; set; } = double.NaN;

    public static SlTpHolder CreateSL(double price, PriceMeasurement priceMeasurement, bool isTrailing = false, double quantity = double.NaN)
        => new() { Type = CloseOrderType.StopLoss, Price = price, PriceMeasurement = priceMeasurement, IsTrailing = isTrailing, Quantity = quantity };

    /// <summary>A take-profit at a price.</summary>
    public static SlTpHolder CreateTP(double price) => CreateTP(price, PriceMeasurement.Absolute);

    public static SlTpHolder CreateTP(double price, PriceMeasurement priceMeasurement, double quantity = double.NaN)
        => new() { Type = CloseOrderType.TakeProfit, Price = price, PriceMeasurement = priceMeasurement, Quantity = quantity };

    public override string ToString() => $"{this.Type} {this.Price} ({this.PriceMeasurement}){(this.IsTrailing ? " trailing" : string.Empty)}";
}
