namespace TradingPlatform.BusinessLayer;

/// <summary>The volume traded at one price of a volume profile.</summary>
public partial class VolumeDataItem
{
    public double Volume { get; set; } = double.NaN;
    public double BuyVolume { get; set; } = double.NaN;
    public double SellVolume { get; set; } = double.NaN;
    public int Trades { get; set; }
    public int BuyTrades { get; set; }
    public int SellTrades { get; set; }
}
