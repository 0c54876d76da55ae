namespace TradingPlatform.BusinessLayer;

public sealed partial class ConnectionsManager
{
    private const string ConnectionNameKey = "Name";
    private const string VendorNameKey = "VendorName";
    private const string ConnectionIdKey = "ConnectionId";
    private const string StateKey = "State";
    private const string ParametersKey = "Parameters";

    /// <summary>
    /// The user's connections as settings (one group each: name, vendor, connection id, the connection's parameters
    /// and whether it was connected), as the host saves them. Setting them back puts the saved parameters and state on
    /// the listed connections of the same vendor and name; the host reconnects those that were connected.
    /// </summary>
    public IList<SettingItem> Settings
    {
        get
        {
            var result = new List<SettingItem>();
            var live = this.All;
            foreach (var info in this.ConnectionsInfo.Where(i => !i.IsTechnical))
            {
                var connection = live.FirstOrDefault(c => c.Info != null && c.Info.VendorName == info.VendorName && c.Info.Name == info.Name);
                var state = connection?.State ?? info.InitialState;
                result.Add(new SettingItemGroup(info.Id, new List<SettingItem>
                {
                    new SettingItemString(ConnectionNameKey, info.Name),
                    new SettingItemString(VendorNameKey, info.VendorName),
                    new SettingItemString(ConnectionIdKey, info.ConnectionId),
                    new SettingItemInteger(StateKey, (int)state),
                    new SettingItemGroup(ParametersKey, connection?.Info?.Settings ?? info.Settings ?? new List<SettingItem>()),
                }));
            }
            return result;
        }
        set
        {
            if (value == null)
                return;

            var infos = this.ConnectionsInfo;
            foreach (var group in value.OfType<SettingItemGroup>())
            {
                var items = group.Value as IList<SettingItem>;
                if (items == null)
                    continue;

                string name = items.GetValueOrDefault<string>(null, ConnectionNameKey);
                string vendorName = items.GetValueOrDefault<string>(null, VendorNameKey);
                var info = infos.FirstOrDefault(i => i.VendorName == vendorName && i.Name == name);
                if (info == null)
                    continue;

                if (items.GetItemByName(ParametersKey)?.Value is IList<SettingItem> parameters && info.Settings != null)
                    CopyValues(parameters, info.Settings);
                if (items.GetItemByName(StateKey)?.Value is int state)
                    info.InitialState = (ConnectionState)state;
            }
        }
    }
}
