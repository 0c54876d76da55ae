/*
 * Gathers the vendor's fixed settings in one static class: client credential and parameter names,
 * a map from server display names to demo and live endpoints, settings group keys, category and
 * broker name strings, a report id and time limits. The range limits are in milliseconds, as the
 * day counts beside them confirm: 7 × 86,400,000 = 604,800,000, and 35 days gives 3,024,000,000.
 */
using System.Collections.Generic;

namespace miriNexV20Vendor
{
    static class Consts
    {
        public const int UNIT_DIGITS = 5;

        public const string CLIENT_ID = "YOUR_CLIENT_ID";
        public const string CLIENT_SECRET = "YOUR_CLIENT_SECRET";

        public const string PARAMETER_ACCESS_TOKEN = "AccessToken";
        public const string PARAMETER_REFRESH_TOKEN = "RefreshToken";
        internal const string PARAMETER_SERVERS_LIST = "ServersList";

        /// <summary>
        /// Must match a ServersList key. The entry below is added under this same constant, so the
        /// default always resolves.
        /// </summary>
        internal const string DEFAULT_SERVER_HOST_KEY = "Europe 2";
        /// <summary>
        /// Expression-bodied, so each access builds a new dictionary: a caller's changes are lost
        /// on the next read, and two reads never return the same instance. Keys must stay distinct,
        /// because a repeated key makes the collection initializer throw ArgumentException on every
        /// access.
        /// </summary>
        internal static IDictionary<string, miriNexServerSettingsSet> ServersList => new Dictionary<string, miriNexServerSettingsSet>
        {
            // Singapore
            {"Singapore 1", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-sg-1.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-sg-1.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            {"Singapore 2", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-sg-2.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-sg-2.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            // Australia
            {"Australia 1", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-au-1.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-au-1.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            {"Australia 2", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-au-2.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-au-2.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            // Europe
            {"Europe 1", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-eu-1.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-eu-1.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            {DEFAULT_SERVER_HOST_KEY, new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-eu-2.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-eu-2.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            // US
            {"East US 1", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-use-1.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-use-1.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
            {"East US 2", new miriNexServerSettingsSet
                {
                    Demo = new miriNexServerConnectionSettings("demo-use-2.mirinexapi.com", DEFAULT_SERVER_PORT),
                    Real = new miriNexServerConnectionSettings("live-use-2.mirinexapi.com", DEFAULT_SERVER_PORT)
                }},
        };
        /// <summary>
        /// Every entry above uses this value. As a const it is fixed at compile time, so it is
        /// valid there even though it is declared later.
        /// </summary>
        internal const int DEFAULT_SERVER_PORT = 5035;

        /// <summary>
        /// The numeric prefixes differ from the declaration order: sorted as text, they give
        /// General, Trading info, Account activity, then Info.
        /// </summary>
        public const string KEY_GENERAL_GROUP = "#10.General";
        public const string KEY_ACCOUNT_ACTIVITY_GROUP = "#30.Account activity";
        public const string KEY_INFO_GROUP = "#80.Info";
        public const string KEY_TRADING_INFO_GROUP = "#20.Trading info";

        /// <summary>
        /// Shared by several broker classes' ExcludedGroups lists, some of which add their own
        /// literal group names.
        /// </summary>
        public const string FOREX_CATEGORY = "Forex";
        public const string CRYPTO_CURRENCY_CATEGORY = "Crypto Currency";

        /// <summary>
        /// Each broker class returns one of these as BrokerName. Spelling and case vary between
        /// entries, so compare with the constants rather than retyping the text.
        /// </summary>
        public const string TELDALIO_BROKER_NAME = "Teldalio";
        public const string FXPRO_BROKER_NAME = "FxPro";
        public const string IC_MARKET_BROKER_NAME = "IC Markets";
        public const string PEPERSTONE_BROKER_NAME = "pepperstone";
        public const string TRADEVIEW_MARKETS_BROKER_NAME = "tradeviewmarkets";
        public const string ROBOFOREX_BROKER_NAME = "roboforex";
        public const string FONDEX_BROKER_NAME = "fondex";
        public const string OCTAFX_BROKER_NAME = "octafx";
        public const string KIMURA_TRADING_BROKER_NAME = "kimuratrading";
        public const string AXIORY_BROKER_NAME = "axiory";
        public const string PURPLE_TRADING_BROKER_NAME = "purpletrading";
        public const string TOP_FX_BROKER_NAME = "TopFX";
        public const string TRADERS_WAY_BROKER_NAME = "Traders Way";
        public const string SCANDINAVIAN_MARKETS_BROKER_NAME = "scm";

        public const string REPORT_PARAMETER_ACCOUNT = "Account";
        /// <summary>
        /// Being 0, this id equals the default of an int, so an id left unset cannot be told apart
        /// from it.
        /// </summary>
        public const int REPORT_ID_DEALS_HISTORY = 0;

        // ticks should be downloaded 7 days at once
        public const long MAX_ALLOWED_TIME_RANGE_TICK1 = 604800000;
        // 35 days
        public const long MAX_ALLOWED_TIME_RANGE_M1_M5 = 3024000000;
        // 245 days
        public const long MAX_ALLOWED_TIME_RANGE_M10_H1 = 21168000000;
        // 366 days
        public const long MAX_ALLOWED_TIME_RANGE_H4_D1 = 31622400000;
        // 1830 days
        public const long MAX_ALLOWED_TIME_RANGE_W1_MN1 = 158112000000;
        // reports limit, 7 days
        public const long MAX_ALLOWED_REPORT_TIME_RANGE = 604800000;

        /// <summary>
        /// In .NET ticks of 100 ns, 10,000,000 is one second; the day-bar interval below is half
        /// that, 0.5 seconds.
        /// </summary>
        public const long UPDATE_ACCOUNT_INTERVAL_TICKS = 10000000;
        public const long UPDATE_DAYBAR_INTERVAL_TICKS = 5000000;
    }
}
