/*
 * Holds the shared state of one part of the vendor class and builds the vendor's metadata for the
 * platform. The fields are caches keyed by symbol id, contract id or request id, plus connection
 * flags, and the constructor creates all of them empty so the rest of the class can read and write
 * them without null checks. The static metadata method supplies two things: the default connection
 * entry and a factory for the connection settings form. In that form, string constants declared
 * here serve as setting keys, and many of them are also the displayed or localized text.
 */
namespace QUAREVIAVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;

    using Metadata2;

    using ProtoBuf.Meta;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;

    using WebSocket4Net;

    using WebSocket = WebSocket4Net.WebSocket;

    public sealed partial class QUAREVIAVendor : Vendor
    {
#region Fields/Properties

        /// <summary>
        /// Used as the metadata vendor name, as the connection id and name of the default
        /// connection, and as the ping meter label.
        /// </summary>
        internal const string VENDOR_NAME = "QUAREVIA";
        /// <summary>
        /// Each of these strings is both the key of a setting item and, for most items, the text
        /// passed to localization, so renaming one changes both the stored key and the label shown.
        /// </summary>
        private const string SETTING_NAME_DROP_CONCURRENT_SESSION = "Drop concurrent session";
        private const string SETTING_NAME_REQUEST_CONTINUATION_HISTORY = "Request continuation history";
        private const string SETTINGITEM_ENABLE_MBO_MODE = "Enable MBO mode";
        private const string SETTING_OTP = "OTP";
        private const string SETTING_NAME_USE_OTP = "Use OTP";
        private const string SETTING_NAME_SHOW_EXPIRED_SYMBOLS = "Show expired symbols";
        private const string SETTING_INCLUDE_OFF_MARKET_TRADES = "Include off market trades";
        private const string SETTING_SERVER_CULCULATION_GREEKS = "Server side calculated greeks";

        private const string SETTING_LIVE_API_URL = "Live API url";
        private const string API_LIVE_DEFAULT_URL = "api.quarevia.com";
        private const string API_LIVE_LONDON_URL = "api-london.quarevia.com";
        private const string API_LIVE_US_CHICAGO_URL = "api-chicago.quarevia.com";
        private const string API_LIVE_SYDNEY_URL = "api-sydney.quarevia.com";
        private const string API_LIVE_SINGAPOURE_URL = "api-singapore.quarevia.com";
        private const string API_LIVE_HONGKONG_URL = "api-hongkong.quarevia.com";
        /// <summary>
        /// The demo host is not among the selector choices built in the connection form.
        /// </summary>
        private const string API_DEMO_URL = "demoapi.quarevia.com";

        /// <summary>
        /// Starts as the default live host, set in the constructor before the ping meter is
        /// created.
        /// </summary>
        private string apiLiveURL;
        private readonly PingMeter pingMeter;

        private WebSocket webSocketStream;

        /// <summary>
        /// Starts null, so code reading it must handle the case where no logon result has arrived
        /// yet.
        /// </summary>
        private UserSession2.LogonResult lastLogonResult = null;

        /// <summary>
        /// Custom date pattern with a literal 'T' separator, whole seconds only and no zone offset.
        /// </summary>
        private const string BASE_TIME_PATTERN = "yyyy-MM-dd'T'HH:mm:ss";
        private const string KEY_GENERAL_GROUP = "#10.General";
        private const string KEY_INFO_GROUP = "#80.Info";
        private const string COMMENT_USER_ATTRIBUTE = "comment";
        private const string COMMA_REPLACE_CODE = "<comma>";
        private const string QUOTES_REPLACE_CODE = "<quotes>";
        private const string GENERATED_FROM_LEVEL1 = "generated_from_level1";
        /// <summary>
        /// Flags and counters set after construction; the booleans default to false, matching the
        /// form defaults for the corresponding options.
        /// </summary>
        private DateTime baseTime;
        private int requestId;
        private bool requestContinueationHistory;
        private bool enableMbo;
        private bool showExpiredSymbols;
        private bool includeOffMarketTrades;
        private bool serverSideCalculatedGreeks;
        private IDictionary<int, MessageAccount> messageAccountCache;
        private double prevAccountSummaryStatusProfitLoss;
        private double prevAccountSummaryStatusOte;

        /// <summary>
        /// DateTime.MinValue marks that no connection time has been recorded yet.
        /// </summary>
        private DateTime connectedTime = DateTime.MinValue;
        /// <summary>
        /// Holds only the five weekdays, Monday through Friday; Saturday and Sunday are absent
        /// despite the name.
        /// </summary>
        private DayOfWeek[] allWeek = new DayOfWeek[] { DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday };

        /// <summary>
        /// A private serializer model rather than the shared default, so its settings affect only
        /// this vendor.
        /// </summary>
        private readonly RuntimeTypeModel protoSerializer;
        /// <summary>
        /// Pending-response waiters: the general cache is keyed by a long request id, and the
        /// place-order cache by a string key.
        /// </summary>
        private readonly ConcurrentDictionary<long, ResponseWaiterBase> requestsCache;
        private readonly ConcurrentDictionary<string, ResponseWaiter<string>> placeOrderRequestsCache;
        private readonly SymbolSearchFtpFileWrapper symbolSearchFileWrapper;

        /// <summary>
        /// Both caches hold contract metadata, one keyed by string and one by numeric contract id,
        /// so each kind of lookup works without a scan.
        /// </summary>
        private readonly ConcurrentDictionary<string, ContractMetadata> contractsMetadataCache;
        private readonly ConcurrentDictionary<uint, ContractMetadata> contractsMetadataCacheByContractId;
        /// <summary>
        /// Each map links a contract id to a symbol id for one subscription kind: the three
        /// quote-level streams and the daily bar stream.
        /// </summary>
        private readonly ConcurrentDictionary<uint, string> subscribeQ1SymbolIdsByContract;
        private readonly ConcurrentDictionary<uint, string> subscribeQ2SymbolIdsByContract;
        private readonly ConcurrentDictionary<uint, string> subscribeQ3SymbolIdsByContract;
        private readonly ConcurrentDictionary<uint, string> subscribeDayBarSymbolIdsByContract;
        private readonly ConcurrentDictionary<string, ContractMetadata> optionsMetadataCache;
        private readonly List<string> subscribeOptionMaturityMetadataCache;
        private readonly ConcurrentDictionary<string, uint> optionsSubscribeRequestIdsBySymbolId;
        private readonly ConcurrentDictionary<uint, Quote> lastQuotesForSymbol;
        /// <summary>
        /// Two-level map: the outer key is a string, and the inner map is keyed by an int.
        /// </summary>
        private readonly ConcurrentDictionary<string, ConcurrentDictionary<int, PositionInfo>> positionInfoCache;
        private readonly ConcurrentDictionary<string, OrderIdsInfo> orderClientIdsCache;
        private readonly ConcurrentDictionary<string, BracketsCacheItem> bracketsCache;
        /// <summary>
        /// Unlike most neighbouring caches, these are plain Dictionary and HashSet instances, which
        /// are not thread-safe, so concurrent access must be serialized by the caller.
        /// </summary>
        private readonly Dictionary<string, List<MessageTrade>> tradeMessagesCacheBySymbol;
        private readonly Dictionary<string, bool> tradesSentToClient;
        private readonly ConcurrentDictionary<int, TradingSession2.SessionInformationReport> cachedSessionInformationReport;
        private readonly HashSet<string> stopGenerateLeve2FromLevel1SymbolIds;
        private Dictionary<int, ContributorMetadata> contributorMetadataCache;

        /// <summary>
        /// Dedicated private lock object, so no outside code can take the same lock.
        /// </summary>
        private readonly object historicalOrdersLocker = new object();

        private readonly ConcurrentDictionary<string, QuotesInMemoryStorage<Last>> lastStorages;
        private readonly Dictionary<string, LastQuoteInfo> lastQuoteInfos;
        /// <summary>
        /// Three levels: string key, then a long price key, then the set of item ids seen at that
        /// price.
        /// </summary>
        private readonly Dictionary<string, Dictionary<long, HashSet<string>>> existedLevel2ItemsIdsByPrice;

        /// <summary>
        /// Cached connection facts kept as plain fields and filled after construction.
        /// </summary>
        private bool cachedFromAllowedFCMId;
        private bool cachedIsLive;
        private string cachedUserName;

#endregion Fields/Properties

#region ~Constructors/Destructors

        /// <summary>
        /// Creates every cache empty, so no field in this part starts null apart from the logon
        /// result, web socket and contributor map reassignments.
        /// </summary>
        public QUAREVIAVendor()
        {
            // With implicit zero defaults disabled, zero-valued members are serialized explicitly
            // instead of being omitted.
            protoSerializer = RuntimeTypeModel.Create();
            protoSerializer.UseImplicitZeroDefaults = false;
            requestsCache = new ConcurrentDictionary<long, ResponseWaiterBase>();
            placeOrderRequestsCache = new ConcurrentDictionary<string, ResponseWaiter<string>>();

            // Must run before the ping meter is built at the line below, which reads apiLiveURL;
            // swapping the order would pass a null host.
            this.apiLiveURL = API_LIVE_DEFAULT_URL;

            this.symbolSearchFileWrapper = new SymbolSearchFtpFileWrapper();

            contractsMetadataCache = new ConcurrentDictionary<string, ContractMetadata>();
            contractsMetadataCacheByContractId = new ConcurrentDictionary<uint, ContractMetadata>();
            subscribeQ1SymbolIdsByContract = new ConcurrentDictionary<uint, string>();
            subscribeQ2SymbolIdsByContract = new ConcurrentDictionary<uint, string>();
            subscribeQ3SymbolIdsByContract = new ConcurrentDictionary<uint, string>();
            subscribeDayBarSymbolIdsByContract = new ConcurrentDictionary<uint, string>();
            optionsMetadataCache = new ConcurrentDictionary<string, ContractMetadata>();
            subscribeOptionMaturityMetadataCache = new List<string>();
            optionsSubscribeRequestIdsBySymbolId = new ConcurrentDictionary<string, uint>();
            lastQuotesForSymbol = new ConcurrentDictionary<uint, Quote>();
            positionInfoCache = new ConcurrentDictionary<string, ConcurrentDictionary<int, PositionInfo>>();
            orderClientIdsCache = new ConcurrentDictionary<string, OrderIdsInfo>();
            bracketsCache = new ConcurrentDictionary<string, BracketsCacheItem>();
            tradeMessagesCacheBySymbol = new Dictionary<string, List<MessageTrade>>();
            tradesSentToClient = new Dictionary<string, bool>();
            cachedSessionInformationReport = new ConcurrentDictionary<int, TradingSession2.SessionInformationReport>();
            // The ping meter always measures the default live host here, whatever host is selected
            // later in the settings.
            pingMeter = new PingMeter(VENDOR_NAME, "https://" + apiLiveURL);
            stopGenerateLeve2FromLevel1SymbolIds = new HashSet<string>();

            lastStorages = new ConcurrentDictionary<string, QuotesInMemoryStorage<Last>>();
            lastQuoteInfos = new Dictionary<string, LastQuoteInfo>();
            existedLevel2ItemsIdsByPrice = new Dictionary<string, Dictionary<long, HashSet<string>>>();

            this.contributorMetadataCache = new Dictionary<int, ContributorMetadata>();
        }

#endregion ~Constructors/Destructors

        /// <summary>
        /// Static so the platform can read vendor metadata without creating an instance; both
        /// delegates are evaluated only when the platform invokes them.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            // The default connection list holds one built-in broker entry that starts
            // disconnected, with a single registration link.
            return new VendorMetaData
            {
                VendorName = VENDOR_NAME,
                GetDefaultConnections = () =>
                    new List<ConnectionInfo>
                    {
                        CreateDefaultConnectionInfo(Assembly.GetExecutingAssembly(), "AMP/QUAREVIA", VENDOR_NAME, "amp.svg", "AMP/QUAREVIA",
                            isBuiltinBroker: true, ConnectionState.Disconnected, additionalConnectionInfo: null,
                        new List<ConnectionInfoLink>
                        {
                            new ConnectionInfoLink
                            {
                                Text = "Register demo",
                                URL = "https://vip.ampfutures.com/mitano-quarevia",
                            },
                        })
                    },
                GetConnectionParameters = () =>
                {
                    // The first item, the default host, is also passed as the selector's initial
                    // value, so its position in the list matters.
                    var liveApiUrlItems = new List<SelectItem>
                    {
                        new SelectItem("Default", API_LIVE_DEFAULT_URL),
                        new SelectItem("London", API_LIVE_LONDON_URL),
                        new SelectItem("Chicago", API_LIVE_US_CHICAGO_URL),
                        new SelectItem("Sydney", API_LIVE_SYDNEY_URL),
                        new SelectItem("Singapore", API_LIVE_SINGAPOURE_URL),
                        new SelectItem("Hong Kong", API_LIVE_HONGKONG_URL)
                    };
                    // Every boolean toggle in this group defaults to false; labels come either
                    // from a localization key lookup or from the localization helper with literal
                    // text.
                    var connectionForm = new List<SettingItem>
                    {
                        new SettingItemBoolean(SETTING_NAME_REQUEST_CONTINUATION_HISTORY, false)
                        {
                            // This item uses the key-based localization call, while the others
                            // pass text through the other helper.
                            Text = loc.key(SETTING_NAME_REQUEST_CONTINUATION_HISTORY)
                        },
                        new SettingItemBoolean(SETTINGITEM_ENABLE_MBO_MODE, false)
                        {
                            Text = loc._("Enable 'Market by Order' (MBO) mode")
                        },
                        new SettingItemBoolean(SETTING_NAME_SHOW_EXPIRED_SYMBOLS, false)
                        {
                            Text = loc._(SETTING_NAME_SHOW_EXPIRED_SYMBOLS)
                        },
                        new SettingItemBoolean(SETTING_INCLUDE_OFF_MARKET_TRADES, false)
                        {
                            Text = loc._(SETTING_INCLUDE_OFF_MARKET_TRADES)
                        },
                        new SettingItemBoolean(SETTING_SERVER_CULCULATION_GREEKS, false)
                        {
                            Text = loc._(SETTING_SERVER_CULCULATION_GREEKS)
                        },
                        new SettingItemBoolean(SETTING_NAME_USE_OTP, false)
                        {
                            Text = loc._("Use QUAREVIA OTP (Two-Factor Authentication)")
                        },
                        new SettingItemSelectorLocalized(
                            SETTING_LIVE_API_URL,
                            liveApiUrlItems[0],
                            liveApiUrlItems)
                            {
                                Text = loc._(SETTING_LIVE_API_URL)
                            }
                    };
                    // One shared separator group, so all exchange checkboxes appear together under
                    // a single heading.
                    SettingItemSeparatorGroup exchangesSeparatorGroup = new SettingItemSeparatorGroup("Exchanges", 100);
                    // Adds one checkbox per entry of the friendly-names map, using the map key as
                    // the setting name and the map value as the label; a box is checked by default
                    // only if its key is in the default file list.
                    connectionForm.AddRange(SymbolSearchFtpFileWrapper.FtpFilesFriendlyNamesMap.Select(
                        kvp => new SettingItemBoolean(kvp.Key, SymbolSearchFtpFileWrapper.DefaultFiles.Contains(kvp.Key), 0)
                        {
                            Text = kvp.Value,
                            SeparatorGroup = exchangesSeparatorGroup
                        }));

                    // Builds the final form as two groups. The connection group has a demo/real
                    // radio defaulting to demo, an empty user name, an empty password, a
                    // drop-concurrent-session option defaulting to true, and an OTP item with
                    // limited external visibility. The second group holds the additional options
                    // built above.
                    var connection = new List<SettingItem>
                    {
                        new SettingItemGroup("ConnectionGroup", new List<SettingItem>
                        {
                            new SettingItemRadioLocalized(
                                Vendor.CONNECTION,
                                new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                                new List<SelectItem>
                                {
                                    new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                                    new SelectItem(Vendor.CONNECTION_REAL, Vendor.CONNECTION_REAL)
                                }),
                            new SettingItemString(Vendor.LOGIN_PARAMETER_USER, string.Empty),
                            new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder("", true, "")),
                            new SettingItemBoolean(SETTING_NAME_DROP_CONCURRENT_SESSION, true),
                            new TradingPlatform.BusinessLayer.Settings.OTP.SettingItemOTP(SETTING_OTP, new TradingPlatform.BusinessLayer.Settings.OTP.OTPHolder())
                            {
                                VisibilityMode = VisibilityMode.ExternalLimited
                            }
                        }),
                        new SettingItemGroup("AdditionalParametersGroup", connectionForm)
                    };
                    
                    // A fresh list is built on each call, so the form returned always carries the
                    // default values above.
                    return connection;
                }
            };
        }
    }
}
