using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A broker's built-in connection of a vendor: its name, description, icon and group, whether it is the broker's
    /// own preset, its initial state and links (the form 035's QUAREVIA calls, with named arguments). The additional
    /// information is not kept.
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string name, string description, string iconPath,
        string group, bool isBuiltinBroker, ConnectionState connectionState, object additionalConnectionInfo, IEnumerable<ConnectionInfoLink> links)
    {
        var connectionInfo = CreateDefaultConnectionInfo(callingAssembly, name, description, iconPath, connectionState, links?.ToList());
        connectionInfo.Group = group;
        connectionInfo.IsBuiltinBroker = isBuiltinBroker;
        return connectionInfo;
    }
}
