namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A price level's time and market maker, as the market-depth ladder shows them (MDDataModel): the time of the level's
/// latest quote, and the quote's id when one quote makes the level (null when several are summed).
/// </summary>
public partial class Level2Item
{
    public DateTime QuoteTime { get; set; }

    public string MMID { get; set; }
}
