using System.Reflection;

namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>
    /// A connection a vendor offers by default, named by its connection key, served by the provider, described by its
    /// resource and grouped under the common resource, in the given initial state (the form 051 calls).
    /// </summary>
    public static ConnectionInfo CreateDefaultConnectionInfo(Assembly callingAssembly, string resource, string providerName, string connectionKey,
        string resourceCommon, bool hasTradingSupport, ConnectionState initialState)
    {
        var connectionInfo = CreateDefaultConnectionInfo(type: callingAssembly, id: connectionKey, name: providerName, description: resource,
            groupName: resourceCommon, state: initialState);
        connectionInfo.HasTradingSupport = hasTradingSupport;
        return connectionInfo;
    }
}
