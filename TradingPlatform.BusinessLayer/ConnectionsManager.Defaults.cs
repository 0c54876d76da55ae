using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public sealed partial class ConnectionsManager
{
    private ConnectionInfo[] connectionsInfo;

    /// <summary>
    /// The connections the vendor parts offer (each vendor's GetVendorMetaData().GetDefaultConnections), with the
    /// vendor's connection settings. Reading it runs the vendors' static members; a vendor that fails is left out.
    /// </summary>
    public ConnectionInfo[] ConnectionsInfo
    {
        get
        {
            lock (this.locker)
            {
                if (this.connectionsInfo != null)
                    return this.connectionsInfo;
            }

            Type[] types;
            lock (this.locker)
                types = this.vendorTypes;

            var result = new List<ConnectionInfo>();
            foreach (var type in types)
            {
                try
                {
                    var metaData = GetMetaData(type);
                    if (metaData?.VendorName == null)
                        continue;

                    lock (this.locker)
                        this.vendorTypesByName.TryAdd(metaData.VendorName, type);

                    foreach (var info in metaData.GetDefaultConnections?.Invoke() ?? new List<ConnectionInfo>())
                    {
                        info.VendorName ??= metaData.VendorName;
                        info.VendorAssembly ??= type.Assembly;
                        info.Settings ??= metaData.GetConnectionParameters?.Invoke() ?? new List<SettingItem>();
                        result.Add(info);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, $"Vendor {type.FullName} can't list its connections");
                }
            }

            lock (this.locker)
                return this.connectionsInfo ??= result.ToArray();
        }
    }

    /// <summary>
    /// Creates a connection from a listed connection with its own copy of the vendor's settings: the vendor's
    /// defaults (GetConnectionParameters), then the listed connection's values (with copies of its own settings the
    /// defaults lack), then the user's values, matched by name within their groups.
    /// </summary>
    public Connection CreateConnection(ConnectionInfo info, IList<SettingItem> userSettings)
    {
        var vendorType = this.FindVendorType(info.VendorName);
        var settings = (vendorType == null ? null : GetMetaData(vendorType)?.GetConnectionParameters?.Invoke()) ?? new List<SettingItem>();
        CopyValues(info.Settings, settings, true);
        CopyValues(userSettings, settings);

        var copy = new ConnectionInfo
        {
            Name = info.Name,
            VendorName = info.VendorName,
            ConnectionId = info.ConnectionId,
            Description = info.Description,
            Group = info.Group,
            AllowCreateCustomConnections = info.AllowCreateCustomConnections,
            InitialState = info.InitialState,
            Links = info.Links,
            DocsUrl = info.DocsUrl,
            VendorAssembly = info.VendorAssembly,
            SyncMsgProcessing = info.SyncMsgProcessing,
            Settings = settings
        };
        return this.CreateConnection(copy);
    }

    private Type FindVendorType(string vendorName)
    {
        _ = this.ConnectionsInfo;
        lock (this.locker)
            return vendorName != null && this.vendorTypesByName.TryGetValue(vendorName, out var type) ? type : null;
    }

    /// <summary>Sets the values of the target's settings from the source's settings of the same name (groups by their items).</summary>
    private static void CopyValues(IEnumerable<SettingItem> source, IList<SettingItem> target, bool addMissing = false)
    {
        if (source == null || target == null)
            return;

        foreach (var sourceItem in source)
        {
            var targetItem = target.FirstOrDefault(t => t != null && sourceItem != null && t.Name == sourceItem.Name);
            if (targetItem == null)
            {
                if (addMissing && sourceItem != null)
                    target.Add(sourceItem.GetCopy());
                continue;
            }

            if (targetItem is SettingItemGroup && sourceItem is SettingItemGroup)
                CopyValues(sourceItem.Value as IEnumerable<SettingItem>, targetItem.Value as IList<SettingItem>, addMissing);
            else
                targetItem.Value = sourceItem.Value;
        }
    }
}
