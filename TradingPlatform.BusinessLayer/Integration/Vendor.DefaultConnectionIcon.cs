using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A connection a vendor offers by default, named by the vendor's name, with its description, icon and links
    /// (the form of CreateDefaultConnectionInfo the vendors with an icon call).
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string name, string description, string iconPath,
        IList<ConnectionInfoLink> links)
    {
        var connectionInfo = CreateDefaultConnectionInfo(type: callingAssembly, id: name, name: name, description: description, links: links);
        connectionInfo.IconPath = iconPath;
        return connectionInfo;
    }
}
