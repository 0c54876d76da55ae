namespace TradingPlatform.BusinessLayer;

/// <summary>The volume figures of one bar (or of one price level within a bar): trades, volumes and delta range.</summary>
public partial class VolumeAnalysisItem
{
    public int Trades { get; set; }
    public int BuyTrades { get; set; }
    public int SellTrades { get; set; }

    public double Volume { get; set; }
    public double BuyVolume { get; set; }
    public double SellVolume { get; set; }

    /// <summary>The largest volume of a single trade.</summary>
    public double MaxOneTradeVolume { get; set; }

    /// <summary>The lowest and highest running delta (buy minus sell volume) seen while the bar was built.</summary>
    public double MinDelta { get; set; }
    public double MaxDelta { get; set; }
}
