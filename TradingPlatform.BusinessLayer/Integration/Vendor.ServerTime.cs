namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The vendor's server time (a replaying vendor: the replayed time); null where the vendor has none.</summary>
    public virtual DateTime? ServerTime => null;
}
