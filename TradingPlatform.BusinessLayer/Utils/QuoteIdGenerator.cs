namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The replay data sources' name for IdGenerator: ids of the order book levels they synthesize.</summary>
public static class QuoteIdGenerator
{
    public static string NextId() => IdGenerator.GetNext();
}
