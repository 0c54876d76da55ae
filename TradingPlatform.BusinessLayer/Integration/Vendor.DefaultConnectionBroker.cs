using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A broker's built-in connection of a vendor: the connection's name, the vendor's name, its icon and description,
    /// whether it is the broker's own preset, its initial state and links (the form 035's QUAREVIA calls, with named
    /// arguments). The additional information is not kept.
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string connectionName, string vendorName, string iconPath,
        string description, bool isBuiltinBroker, ConnectionState connectionState, object additionalConnectionInfo, IEnumerable<ConnectionInfoLink> links)
    {
        var connectionInfo = CreateDefaultConnectionInfo(type: callingAssembly, id: connectionName, name: vendorName, description: description,
            state: connectionState, links: links?.ToList());
        connectionInfo.IconPath = iconPath;
        connectionInfo.IsBuiltinBroker = isBuiltinBroker;
        return connectionInfo;
    }
}
