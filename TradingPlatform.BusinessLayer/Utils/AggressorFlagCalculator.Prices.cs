namespace TradingPlatform.BusinessLayer.Utils;

public sealed partial class AggressorFlagCalculator
{
    /// <summary>
    /// The side of a trade at <paramref name="price"/> against a given bid and ask (e.g. a historical quote): at or
    /// above the ask a buy, at or below the bid a sell, between them not known.
    /// </summary>
    public static AggressorFlag CalculateAggressorFlag(double bid, double ask, double price)
    {
        if (!double.IsNaN(ask) && price >= ask)
            return AggressorFlag.Buy;
        if (!double.IsNaN(bid) && price <= bid)
            return AggressorFlag.Sell;
        return AggressorFlag.None;
    }
}
