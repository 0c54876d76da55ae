namespace TradingPlatform.BusinessLayer;

/// <summary>A detailed book level's identity, queue priority and quote time (read by 007's ladder size calculators).</summary>
public partial class Level2Item
{
    public string Id { get; set; }

    public long Priority { get; set; }

    public DateTime QuoteTime { get; set; }
}
