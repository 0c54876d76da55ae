/*
 * Holds the Binance vendor's settings, history-loading requests and shared service references as
 * plain property holders, most fixed at construction through init-only setters over readonly
 * fields. BinanceLastTradeInfo and its collection form a data contract whose explicit member names
 * fix the serialized shape of per-symbol last trade dates. BinanceBrokerIdManager builds a client
 * order id by putting a fixed prefix and a broker id, chosen by vendor type, in front of an order
 * id, capped at 32 characters. It strips that prefix again when ids come back. A small formatting
 * description appends a fixed suffix to integers.
 */
namespace 낙
{
    using System;
    using System.Runtime.Serialization;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using BinanceAPI.Clients.Business;
    using StreamConnectionManager.Models;
    using TradingPlatform.BusinessLayer.Integration;

    /// <summary>
    /// Properties with init accessors sit over readonly fields and can only be set in an object
    /// initializer. The ten with set accessors can change after creation: feed name, comment
    /// pattern and characters, both loading periods, the orders history limit, broker id, order
    /// book depth, events route and trace logging.
    /// </summary>
    internal class BinanceVendorSettings
    {
        private string feedName;
        private string commentPattern;
        private char[] commentAllowedChars;
        private TimeSpan userTradesLoadingPeriod;
        private readonly int userTradesPerRequestLimit;
        private int ordersHistoryPerRequestLimit;
        private TimeSpan historyLoadingPeriod;
        private string brokerId;
        private readonly Level1UpdateFrequency level1UpdateFrequency;
        private readonly TimeSpan level1UpdatePeriod;
        private readonly string accountCustomName;
        private readonly bool allowLoadUserTradesHistory;
        private readonly bool allowLoadUserOrdersHistory;
        private readonly bool isTestnet;
        private readonly PnlCalculationPrice slTpTriggerPrice;
        private readonly OpenInterestMode openInterestMode;
        private readonly TimeSpan openInterestUpdatePeriod;
        private readonly bool calculatePnlLocally;
        private readonly PnlCalculationPrice pnlCalculationPrice;
        private readonly PnlCalculationFormula pnlCalculationFormula;
        private readonly RealtimeTradesSource realtimeTradesSource;
        private readonly bool loadFundingRatesEnabled;
        private readonly TimeSpan checkOrdersInterval;
        private int orderBookDepth;
        private readonly StreamConnectionLibrary streamConnectionLibrary;
        private readonly bool useAutoBorrowing;
        private readonly bool closeListenKeyOnDisconnect;
        private string eventsRoute;
        private bool isTraceLogsEnabled;

        #region Properties

        public string FeedName { get => feedName; set => feedName = value; }
        public string CommentPattern { get => commentPattern; set => commentPattern = value; }
        /// <summary>
        /// The same array instance is stored and returned, so an element change made through any
        /// holder is seen by every other holder.
        /// </summary>
        public char[] CommentAllowedChars { get => commentAllowedChars; set => commentAllowedChars = value; }
        public TimeSpan UserTradesLoadingPeriod { get => userTradesLoadingPeriod; set => userTradesLoadingPeriod = value; }
        /// <summary>
        /// Unlike OrdersHistoryPerRequestLimit, this limit is init-only and stays fixed once the
        /// settings object is built.
        /// </summary>
        public int UserTradesPerRequestLimit { get => userTradesPerRequestLimit; init => userTradesPerRequestLimit = value; }
        public int OrdersHistoryPerRequestLimit { get => ordersHistoryPerRequestLimit; set => ordersHistoryPerRequestLimit = value; }
        public TimeSpan HistoryLoadingPeriod { get => historyLoadingPeriod; set => historyLoadingPeriod = value; }
        public string BrokerId { get => brokerId; set => brokerId = value; }
        public Level1UpdateFrequency Level1UpdateFrequency { get => level1UpdateFrequency; init => level1UpdateFrequency = value; }
        public TimeSpan Level1UpdatePeriod { get => level1UpdatePeriod; init => level1UpdatePeriod = value; }
        public string AccountCustomName { get => accountCustomName; init => accountCustomName = value; }
        public bool AllowLoadUserTradesHistory { get => allowLoadUserTradesHistory; init => allowLoadUserTradesHistory = value; }
        public bool AllowLoadUserOrdersHistory { get => allowLoadUserOrdersHistory; init => allowLoadUserOrdersHistory = value; }
        public bool IsTestnet { get => isTestnet; init => isTestnet = value; }
        public PnlCalculationPrice SlTpTriggerPrice { get => slTpTriggerPrice; init => slTpTriggerPrice = value; }
        public OpenInterestMode OpenInterestMode { get => openInterestMode; init => openInterestMode = value; }
        public TimeSpan OpenInterestUpdatePeriod { get => openInterestUpdatePeriod; init => openInterestUpdatePeriod = value; }
        public bool CalculatePnlLocally { get => calculatePnlLocally; init => calculatePnlLocally = value; }
        public PnlCalculationPrice PnlCalculationPrice { get => pnlCalculationPrice; init => pnlCalculationPrice = value; }
        public PnlCalculationFormula PnlCalculationFormula { get => pnlCalculationFormula; init => pnlCalculationFormula = value; }
        public RealtimeTradesSource RealtimeTradesSource { get => realtimeTradesSource; init => realtimeTradesSource = value; }
        public bool LoadFundingRatesEnabled { get => loadFundingRatesEnabled; init => loadFundingRatesEnabled = value; }
        public TimeSpan CheckOrdersInterval { get => checkOrdersInterval; init => checkOrdersInterval = value; }
        public int OrderBookDepth { get => orderBookDepth; set => orderBookDepth = value; }
        public StreamConnectionLibrary StreamConnectionLibrary { get => streamConnectionLibrary; init => streamConnectionLibrary = value; }
        public bool UseAutoBorrowing { get => useAutoBorrowing; init => useAutoBorrowing = value; }
        public bool CloseListenKeyOnDisconnect { get => closeListenKeyOnDisconnect; init => closeListenKeyOnDisconnect = value; }
        public string EventsRoute { get => eventsRoute; set => eventsRoute = value; }

        #endregion
        public bool IsTraceLogsEnabled { get => isTraceLogsEnabled; set => isTraceLogsEnabled = value; }
    }

    /// <summary>
    /// A request for one history load made only of init-only values: time range, symbol ids, a
    /// forced-reload flag, a float progress sink, a HistoryPartLoadedHandler callback and a
    /// cancellation token.
    /// </summary>
    internal class BinanceHistoryLoadingParameters
    {
        private readonly DateTime from;
        private readonly DateTime to;
        private readonly string[] symbolIds;
        private readonly bool forceReload;
        private readonly IProgress<float> progress;
        private readonly HistoryPartLoadedHandler callback;
        private readonly CancellationToken cancellationToken;

        #region Properties

        public DateTime From { get => from; init => from = value; }
        public DateTime To { get => to; init => to = value; }
        /// <summary>
        /// Init-only stops the array from being replaced but not its elements from changing, and
        /// the caller still shares that array.
        /// </summary>
        public string[] SymbolIds { get => symbolIds; init => symbolIds = value; }
        public bool ForceReload { get => forceReload; init => forceReload = value; }
        public IProgress<float> Progress { get => progress; init => progress = value; }
        public HistoryPartLoadedHandler Callback { get => callback; init => callback = value; }
        public CancellationToken CancellationToken { get => cancellationToken; init => cancellationToken = value; }

        #endregion
    }

    /// <summary>
    /// Per-connection dependencies set once through init accessors. Market data and trading each
    /// get their own rate limiter and API client, next to the vendor context and the symbol, quote,
    /// history, volume analysis and trading vendors.
    /// </summary>
    internal class BinanceVendorServices
    {
        private readonly BinanceConnectionInfo connectionSettings;
        private readonly BinanceApiLimiter marketDataApiLimiter;
        private readonly BinanceApiLimiter tradingApiLimiter;
        private readonly BinanceAPI.Clients.Abstractions.IBinanceMarketDataClient marketDataApiClient;
        private readonly BinanceAPI.Clients.Abstractions.IBinanceTradingClient tradingApiClient;
        private readonly VendorContext context;
        private readonly ISymbolVendor symbolVendor;
        private readonly IQuoteVendor quoteVendor;
        private readonly IHistoryVendor historyVendor;
        private readonly IVolumeAnalysisVendor volumeAnalysisVendor;
        private readonly ITradingVendor tradingVendor;

        #region Properties

        public BinanceConnectionInfo ConnectionSettings { get => connectionSettings; init => connectionSettings = value; }
        public BinanceApiLimiter MarketDataApiLimiter { get => marketDataApiLimiter; init => marketDataApiLimiter = value; }
        public BinanceApiLimiter TradingApiLimiter { get => tradingApiLimiter; init => tradingApiLimiter = value; }
        public BinanceAPI.Clients.Abstractions.IBinanceMarketDataClient MarketDataApiClient { get => marketDataApiClient; init => marketDataApiClient = value; }
        public BinanceAPI.Clients.Abstractions.IBinanceTradingClient TradingApiClient { get => tradingApiClient; init => tradingApiClient = value; }
        public VendorContext Context { get => context; init => context = value; }
        public ISymbolVendor SymbolVendor { get => symbolVendor; init => symbolVendor = value; }
        public IQuoteVendor QuoteVendor { get => quoteVendor; init => quoteVendor = value; }
        public IHistoryVendor HistoryVendor { get => historyVendor; init => historyVendor = value; }
        public IVolumeAnalysisVendor VolumeAnalysisVendor { get => volumeAnalysisVendor; init => volumeAnalysisVendor = value; }
        public ITradingVendor TradingVendor { get => tradingVendor; init => tradingVendor = value; }

        #endregion
    }

    /// <summary>
    /// The DataMember names, not the property names, are the serialized keys. Renaming a property
    /// keeps the stored format, but changing a Name leaves data written under the old key unread.
    /// </summary>
    [DataContract]
    internal class BinanceLastTradeInfo
    {
        private string symbol;
        private DateTime lastTradeDate;

        #region Properties

        [DataMember(Name = "symbol")]
        public string Symbol { get => symbol; set => symbol = value; }

        [DataMember(Name = "lastTradeDate")]
        public DateTime LastTradeDate { get => lastTradeDate; set => lastTradeDate = value; }

        #endregion
    }

    /// <summary>
    /// Wrapper whose single array member, keyed lastTradeInfo, carries the BinanceLastTradeInfo
    /// entries.
    /// </summary>
    [DataContract]
    internal class BinanceLastTradeInfoCollection
    {
        private BinanceLastTradeInfo[] lastTradeInfo;

        #region Properties

        [DataMember(Name = "lastTradeInfo")]
        public BinanceLastTradeInfo[] LastTradeInfo { get => lastTradeInfo; set => lastTradeInfo = value; }

        #endregion
    }

    internal class BinanceBrokerIdManager
    {
        /// <summary>
        /// CreateClientOrderId cuts longer ids to this length, which also shortens the order id
        /// that TryExtractOrderId can recover.
        /// </summary>
        private const int MaxClientOrderIdLength = 32;

        /// <summary>
        /// Backing instance for Current, created once at type initialization, with spot id from
        /// a.co.낒넏() and futures id from a.co.낒냧().
        /// </summary>
        private static readonly BinanceBrokerIdManager current = new()
        {
            SpotBrokerId = a.co.낒넏(),
            FuturesBrokerId = a.co.낒냧()
        };

        private static readonly BinanceBrokerIdManager alternative = new()
        {
            SpotBrokerId = a.co.낒냪(),
            FuturesBrokerId = a.co.낒냟()
        };

        /// <summary>
        /// Private, so the only instances are the static ones built inside this class.
        /// </summary>
        private BinanceBrokerIdManager()
        {
        }

        public static BinanceBrokerIdManager Current => current;

        /// <summary>
        /// Both ids are settable, so changing them on Current affects every client order id created
        /// or parsed afterwards.
        /// </summary>
        public string SpotBrokerId { get; set; }
        public string FuturesBrokerId { get; set; }
        /// <summary>
        /// Joins prefix, broker id and order id, or a fresh Guid when orderId is null or empty,
        /// then truncates to 32 characters. For example, with a 10-character prefix plus broker id
        /// and no order id, the 36-character Guid string makes 46 characters. That is cut to 32, so
        /// only the first 22 Guid characters remain.
        /// </summary>
        public string CreateClientOrderId(string vendorType, string orderId)
        {
            var brokerId = GetBrokerId(vendorType);
            // Unknown vendor types and empty broker ids yield null rather than an id, so callers
            // must handle a missing client order id.
            if (string.IsNullOrEmpty(brokerId))
            {
                return null;
            }

            var clientOrderId = string.IsNullOrEmpty(orderId) ? $"{a.co.낒넁()}{brokerId}{Guid.NewGuid()}" : $"{a.co.낒넁()}{brokerId}{orderId}";
            return clientOrderId.Length <= MaxClientOrderIdLength ? clientOrderId : clientOrderId[..MaxClientOrderIdLength];
        }


        /// <summary>
        /// Returns false only for a null or empty clientOrderId. Otherwise it sets orderId and
        /// returns true, even when no prefix is found.
        /// </summary>
        public bool TryExtractOrderId(string vendorType, string clientOrderId, out string orderId)
        {
            orderId = null;
            if (string.IsNullOrEmpty(clientOrderId))
            {
                return false;
            }

            var brokerId = GetBrokerId(vendorType);
            // A null broker id interpolates as empty text, so for unknown vendor types the prefix
            // is only the a.co.낒넁() part.
            var prefix = $"{a.co.낒넁()}{brokerId}";
            // IndexOf accepts the prefix at any position, and when it is found the first
            // prefix.Length characters are removed. For example, a 10-character prefix in a
            // 32-character id leaves 22 characters, and an id without the prefix is returned
            // whole.
            orderId = clientOrderId.IndexOf(prefix, StringComparison.InvariantCulture) == -1 ? clientOrderId : clientOrderId[prefix.Length..];

            return true;
        }

        /// <summary>
        /// Maps four vendor type strings in pairs, the first two to SpotBrokerId and the next two
        /// to FuturesBrokerId, using exact case-sensitive comparison. Any other value gives null.
        /// </summary>
        private string GetBrokerId(string vendorType)
        {
            if (vendorType == a.co.넁())
            {
                return SpotBrokerId;
            }
            else if (vendorType == a.co.냩())
            {
                return SpotBrokerId;
            }
            else if (vendorType == a.co.낫())
            {
                return FuturesBrokerId;
            }
            else if (vendorType == a.co.낛())
            {
                return FuturesBrokerId;
            }
            else
            {
                return null;
            }
        }
    }

    /// <summary>
    /// Writes the integer's digits followed directly by the value of a.co.낒넑(). For example, 5
    /// becomes "5" plus that suffix, with no separator.
    /// </summary>
    internal class BinanceIntValueFormattingDescription(int value) : FormattingDescription<int>(value)
    {
        protected override string FormatValue(int value) => $"{value}{a.co.낒넑()}";
    }
}
