using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A connection a vendor offers by default with its icon, links and the state it is listed in (the form 025 calls).
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string name, string description, string iconPath,
        ConnectionState connectionState, IList<ConnectionInfoLink> links = null)
    {
        var connectionInfo = CreateDefaultConnectionInfo(type: callingAssembly, id: name, name: name, description: description,
            state: connectionState, links: links);
        connectionInfo.IconPath = iconPath;
        return connectionInfo;
    }
}
