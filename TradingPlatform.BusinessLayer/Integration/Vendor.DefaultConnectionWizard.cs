using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A connection a vendor offers by default with its icon, initial state and links (the form 028 calls; a vendor
    /// that supports the connection wizard opens in state Wizard).
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string name, string description, string iconPath,
        bool wizardSupport, ConnectionState state, IList<ConnectionInfoLink> connectionLinks)
    {
        var connectionInfo = CreateDefaultConnectionInfo(callingAssembly, name, description, iconPath, connectionLinks);
        connectionInfo.InitialState = state;
        return connectionInfo;
    }
}
