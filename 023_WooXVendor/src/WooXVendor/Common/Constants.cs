/*
 * Holds the constant strings and numbers the vendor shares: settings section and key names, REST
 * and WebSocket endpoints, a margin mode value, setting group identifiers, a group id and the two
 * PnL price labels. Nothing here is computed; the values are fixed at compile time.
 */
namespace WooXVendor.Common
{
    internal partial class Constants
    {
        #region Constants

        internal const string VendorInternalName = "WOO X";
        internal const string InfoSection = "Info";
        internal const string TradingSection = "Trading";
        internal const string ApplicationIdKey = "ApplicationId";
        internal const string ApiKeyKey = "ApiKey";
        internal const string SecretKey = "SecretKey";

        /// <summary>
        /// Setting keys for the PnL percent group; the connection settings built in WooXVendor take
        /// their keys from Resources, so these strings are a separate set.
        /// </summary>
        internal const string PnlpercentCalculationTypeKey = "Pnl basis price type";
        internal const string PnlpercentCalculationFormulaTypeKey = "Pnl percent formula";

        internal const string MARGIN_MODE = "1";
        /// <summary>
        /// Futures REST and both WebSocket streams use one host, while spot public REST uses
        /// another.
        /// </summary>
        internal const string FUTURES_API_URL = "https://api.woox.io";
        internal const string SPOT_PUBLIC_API_URL = "https://api-pub.woo.org";
        internal const string WS_FUTURES_PUBLIC_API_URL = "wss://wss.woox.io/ws/stream";
        internal const string WS_FUTURES_PRIVATE_API_URL = "wss://wss.woox.io/v2/ws/private/stream";
        internal const string USER_AGENT = "YOUR_BROKER_ID";
        public const string GeneralSection = "#10.General";
        public const string InfoSectionName = "#80.Info";
        public const string SpotTradingInformationSection = "#90.Spot trading info";
        public const string FuturesTradingInformationSection = "#95.Futures trading info";
        public const string DEFUALT_GROUP_ID = "default";

        public const int GeneralSectionNumber = 10;
        public const int InfoSectionNumber = 20;

        public const string MarkPrice = "Mark price";
        public const string LastPrice = "Last price";
        #endregion
    }
}
