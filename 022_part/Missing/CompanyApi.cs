namespace BinanceVendor.Configuration;

using TradingPlatform.BusinessLayer;

/// <summary>Reads the connection's id and settings into the parameters the connection builders take.</summary>
internal static class CompanyApi
{
    /// <summary>Null when there is no connection id or no settings to build from.</summary>
    public static ConnectionParameters ParseConnectionSettings(string connectionId, IList<SettingItem> connectionSettings)
    {
        if (string.IsNullOrEmpty(connectionId) || connectionSettings == null)
            return null;

        return new ConnectionParameters(connectionId, connectionSettings);
    }
}

/// <summary>The connection a vendor is built for: its id (which names the market) and its settings.</summary>
internal sealed record ConnectionParameters(string ConnectionId, IList<SettingItem> Settings);
