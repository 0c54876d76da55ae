namespace TradingPlatform.BusinessLayer;

public sealed partial class ConnectionsManager
{
    /// <summary>The vendor classes found in the part assemblies.</summary>
    internal Type[] VendorTypes
    {
        get
        {
            lock (this.locker)
                return this.vendorTypes;
        }
    }
}
