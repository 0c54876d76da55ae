namespace TradingPlatform.BusinessLayer.PowerTrades;

/// <summary>A power-trades zone: a burst of trades within a price height and a time interval, with its volumes and delta.</summary>
public interface IPowerTradesHistoryItem : IHistoryItem
{
    double MaxPrice { get; }
    double MinPrice { get; }
    double CumulativeVolume { get; }
    double CumulativeBuyVolume { get; }
    double CumulativeSellVolume { get; }
    double Delta { get; }
    double DeltaPercent { get; }
    /// <summary>The zone's volume in percent of all volume traded in the basis interval before its end.</summary>
    double BasisRatioPercent { get; }
    DateTime LeftTime { get; }
    DateTime RightTime { get; }
}
