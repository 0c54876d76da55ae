namespace TradingPlatform.BusinessLayer;

public partial class Level2Quote
{
    /// <summary>When the level was last updated (007's ladder size calculators count the levels quoted before it).</summary>
    public DateTime LastUpdateTime { get; set; }
}
