using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A connection a vendor offers by default with its icon, its state and links, and whether the connection screen
    /// offers a demo or real account (the form 035's Oanda calls, with named arguments).
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string name, string description, string iconPath,
        bool showDemoAccountChoose, ConnectionState connectionState, IEnumerable<ConnectionInfoLink> links)
    {
        var connectionInfo = CreateDefaultConnectionInfo(callingAssembly, name, description, iconPath, connectionState, links?.ToList());
        connectionInfo.ShowDemoAccountChoose = showDemoAccountChoose;
        return connectionInfo;
    }
}
