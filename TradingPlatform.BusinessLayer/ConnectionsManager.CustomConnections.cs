namespace TradingPlatform.BusinessLayer;

/// <summary>Connections the user adds to or removes from the list, and the connect progress of any connection.</summary>
public sealed partial class ConnectionsManager
{
    public event EventHandler<ConnectionConnectingProgressChangedEventArgs> ConnectionConnectingProgressChanged;
    public event Action<ConnectionInfo> ConnectionInfoAdded;
    public event Action<ConnectionInfo> ConnectionInfoRemoved;

    /// <summary>A user's connection of that name to the vendor in that group, with the vendor's settings.</summary>
    public ConnectionInfo CreateCustomConnectionInfo(string name, string vendorName, string group)
    {
        var vendorType = this.FindVendorType(vendorName);
        return new ConnectionInfo
        {
            Name = name,
            VendorName = vendorName,
            Group = group,
            ConnectionId = Guid.NewGuid().ToString("N"),
            CreationType = ConnectionCreationType.Custom,
            VendorAssembly = vendorType?.Assembly,
            Settings = (vendorType == null ? null : GetMetaData(vendorType)?.GetConnectionParameters?.Invoke()) ?? new List<SettingItem>(),
        };
    }

    public void AddConnectionInfo(ConnectionInfo info)
    {
        var infos = this.ConnectionsInfo;
        lock (this.locker)
            this.connectionsInfo = infos.Append(info).ToArray();
        this.ConnectionInfoAdded?.Invoke(info);
    }

    /// <summary>Takes the connection off the list; its live connection, if any, is removed (disconnected).</summary>
    public void RemoveConnectionInfo(ConnectionInfo info)
    {
        var infos = this.ConnectionsInfo;
        if (!infos.Contains(info))
            return;
        lock (this.locker)
            this.connectionsInfo = infos.Where(i => i != info).ToArray();
        foreach (var connection in this.All.Where(c => c.Info != null && c.Info.ConnectionId != null && c.Info.ConnectionId == info.ConnectionId))
            this.RemoveConnection(connection);
        this.ConnectionInfoRemoved?.Invoke(info);
    }
}
