using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A vendor of the program: its metadata and its one shared list of connection settings.</summary>
public sealed class VendorInfo
{
    public Type VendorType { get; }
    public VendorMetaData MetaData { get; }
    public IList<SettingItem> ConnectionParameters { get; }

    internal VendorInfo(Type vendorType, VendorMetaData metaData)
    {
        this.VendorType = vendorType;
        this.MetaData = metaData;
        this.ConnectionParameters = metaData.GetConnectionParameters?.Invoke() ?? new List<SettingItem>();
    }
}
