namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor : IVendor
{
    /// <summary>The key a multi-vendor connection knows this sub-vendor by (null for a connection's own vendor).</summary>
    string IVendor.Key { get; set; }
}
