namespace TradingPlatform.BusinessLayer.Integration.Limitation;

/// <summary>The request limits a vendor declares (how many requests of which types a period allows).</summary>
public class LimitationMetadata
{
    public IList<Limit> Limits { get; set; } = new List<Limit>();
}
