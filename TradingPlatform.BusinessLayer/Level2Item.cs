namespace TradingPlatform.BusinessLayer;

/// <summary>One price level of an aggregated book.</summary>
public partial class Level2Item
{
    public double Price { get; set; }
    public double Size { get; set; }
}
