/*
 * Chooses a display name for a connection's vendor. One vendor name returns the connection's
 * Info.Group, names found in the lookup table return their short name, and any other returns
 * Info.VendorName.
 */
namespace AccountOverviewPanel
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;

    internal static class ConnectionExtension
    {
        private static Dictionary<string, string> userFriendlyVendorNames = new Dictionary<string, string>
        {
            { "TheTradingPit dxFeed", "dxFeed" },
            { "miriNexV20Vendor", "miriNex" },
        };
        public static string GetUserFriendlyVendorName(this Connection connection)
        {
            if (connection.VendorName == "Binance")
            {
                return connection.Info.Group;
            }
            // The lookup uses connection.VendorName, but the fallback returns
            // connection.Info.VendorName.
            if(!userFriendlyVendorNames.TryGetValue(connection.VendorName, out string userFriendClearName))
            {
                return connection.Info.VendorName;
            }
            return userFriendClearName;
        }
    }
}
