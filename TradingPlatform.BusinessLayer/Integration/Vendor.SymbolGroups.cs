namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The groups the vendor sorts its symbols into; none unless the vendor has them.</summary>
    public virtual IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token) => new List<MessageSymbolGroup>();
}
