namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The vendors of the program (the vendor classes of the part assemblies) with their metadata. Reading the list runs
/// the vendors' static members; a vendor that fails to describe itself is left out.
/// </summary>
public sealed class VendorsManager
{
    private readonly object locker = new();
    private VendorInfo[] vendors;

    public IEnumerable<VendorInfo> Vendors
    {
        get
        {
            lock (this.locker)
            {
                if (this.vendors != null)
                    return this.vendors;
            }

            var result = new List<VendorInfo>();
            foreach (var type in Core.Instance.Connections.VendorTypes)
            {
                try
                {
                    var metaData = ConnectionsManager.GetMetaData(type);
                    if (metaData?.VendorName != null)
                        result.Add(new VendorInfo(type, metaData));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, $"Vendor {type.FullName} can't describe itself");
                }
            }

            lock (this.locker)
                return this.vendors ??= result.ToArray();
        }
    }
}
