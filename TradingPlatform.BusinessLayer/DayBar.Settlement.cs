namespace TradingPlatform.BusinessLayer;

public partial class DayBar
{
    /// <summary>The previous session's settlement price (NaN where the vendor gives none).</summary>
    public double PrevSettlementPrice { get; set; } = double.NaN;
}
