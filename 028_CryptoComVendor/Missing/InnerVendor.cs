using TradingPlatform.BusinessLayer.Integration;

namespace Core
{
    /// <summary>
    /// One market's vendor inside the composite (written from CompositeVendor's calls): a vendor that says whether
    /// it owns a symbol id.
    /// </summary>
    abstract class InnerVendor : Vendor
    {
        internal abstract bool ContainsSymbol(string symbolId);

        public virtual bool IsConnected { get; protected set; }
    }
}
