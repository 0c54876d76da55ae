namespace QuaroTro.Shared
{
    /// <summary>
    /// Keys, sort indexes and group labels shared by the connection settings and the data this
    /// plug-in reports to the platform. The setting keys are the identifiers under which values are
    /// saved and looked up, so changing one stops stored connections from finding their values. The
    /// group texts begin with a "#NN." prefix, which appears to set the display order of groups,
    /// and the sort indexes step by ten so that new items can fit between existing ones. The ask
    /// and bid prefixes are prepended to property names for the two sides of the book.
    /// </summary>
    internal class Constants
    {
        /// <summary>
        /// Unique vendor name
        /// </summary>
        internal const string VendorName = "QuavaBex";

        /// <summary>
        /// Unique settings key
        /// </summary>
        internal const string SettingsKey = "Exchange";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string NameSettingKey = "Name";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string InfoSettingKey = "Info";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string TradingSettingKey = "Trading";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string ApiKeySettingKey = "ApyKey";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string SecretSettingKey = "Secret";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string PublicJwtSettingKey = "PublicJWT";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string PrivateJwtSettingKey = "PrivateJWT";

        /// <summary>
        /// Setting key
        /// </summary>
        internal const string ConnectionTypeSettingKey = "Connection type";

        /// <summary>
        /// Sorting
        /// </summary>
        internal const int SortIndex1 = 10;

        /// <summary>
        /// Sorting
        /// </summary>
        internal const int SortIndex2 = 20;

        /// <summary>
        /// Sorting
        /// </summary>
        internal const int SortIndex3 = 30;

        /// <summary>
        /// Sorting
        /// </summary>
        internal const int SortIndex4 = 40;

        /// <summary>
        /// Sorting
        /// </summary>
        internal const int SortIndex5 = 50;

        /// <summary>
        /// Ask price property
        /// </summary>
        internal const string AskPricePrefix = "ask_";

        /// <summary>
        /// Bid price property
        /// </summary>
        internal const string BidPricePrefix = "bid_";

        /// <summary>
        /// Text
        /// </summary>
        internal const string TradingInfoGroup = "#20.Trading info";

        /// <summary>
        /// Text
        /// </summary>
        internal const string GeneralGroup = "#10.General";

        /// <summary>
        /// Text
        /// </summary>
        internal const string MarginGroup = "#20.Margin";

        /// <summary>
        /// Text
        /// </summary>
        internal const string AccountActivityGroup = "#40.Account activity";

        /// <summary>
        /// Text
        /// </summary>
        internal const string InfoGroup = "#80.Info";
    }
}
