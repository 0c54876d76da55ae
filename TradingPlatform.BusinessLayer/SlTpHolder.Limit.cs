namespace TradingPlatform.BusinessLayer;

public partial class SlTpHolder
{
    /// <summary>The limit price of a stop-limit or limit close order (NaN: none).</summary>
    public double LimitPrice { get; set; } = double.NaN;

    public static SlTpHolder CreateSL(double price, PriceMeasurement priceMeasurement, bool isTrailing, double quantity, double limitPrice)
    {
        var holder = CreateSL(price, priceMeasurement, isTrailing, quantity);
        holder.LimitPrice = limitPrice;
        return holder;
    }

    public static SlTpHolder CreateTP(double price, PriceMeasurement priceMeasurement, double quantity, double limitPrice)
    {
        var holder = CreateTP(price, priceMeasurement, quantity);
        holder.LimitPrice = limitPrice;
        return holder;
    }
}
