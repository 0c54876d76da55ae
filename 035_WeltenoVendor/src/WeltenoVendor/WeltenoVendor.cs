using System.Collections.Concurrent;
using Bridge;
using com.prideren.omne.om;
using com.prideren.rapi;
using WeltenoVendor.RulesProviders;
using WeltenoVendor.Src.Model;
using WeltenoVendor.Src.Utils;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Exceptions;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Integration.ConnectionProviders;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using UsersAudit;
using com.prideren.rapi.@enum;
using Convert = System.Convert;
using NotSupportedException = System.NotSupportedException;

namespace WeltenoVendor;

public sealed partial class WeltenoVendor : Vendor
{
	private const string VENDOR_NAME = "Welteno";

	private const string ACCOUNTS_LIST_CONTEXT = "ACCOUNTS_LIST_CONTEXT";

	private const string KEY_GENERAL_GROUP = "#10.General";
	private const string KEY_INFO_GROUP = "#80.Info";
	private const string KEY_USER_INFO_GROUP = "#90.User info";
	private const string KEY_ACTIVE_SESSIONS_INFO_GROUP = "#91.Active sessions info";
	private const string LOGIN_PARAMETER_DELAY = "Delay";

	private const string R_DATE_FORMAT = "yyyyMMdd";

	private static readonly string timeoutDealticketText =
				loc.key(
					"Significant delays detected while requesting history! \r\n\r\nWelteno historical server did not return data within the specified timeout (60 seconds). Please reconnect the connection.");
	private REngine oEngine;
	private WeltenoDataCallbacks oCallbacks;
	private const string LOGS_TIME_FORMAT = "dd/MM/yyyy HH:mm:ss.fff";
	/// <summary>
	/// Subscription flags requested for day-bar data: best bid/offer (plain and non-display), last
	/// trade and volume.
	/// </summary>
	private readonly SubscriptionFlags daybarFlags = SubscriptionFlags.Best | SubscriptionFlags.Prints | SubscriptionFlags.TradeVolume;

	private const string SETTINGITEM_SERVER_NAME = "Server";
	private const string SETTINGITEM_CONNECT_TO_MARKET_DATA_SERVICE = "Market data";
	private const string SETTINGITEM_CONNECT_TO_HISTORY_SERVICE = "History";
	private const string SETTINGITEM_USE_R_TRADER = "Use RTrader";
	private const string SETTINGITEM_AGGREGATED_MARKET_DATA = "Aggregated market data";
	private const string SETTINGITEM_ENABLE_MBO_MODE = "Enable MBO mode";
	private const string SETTINGITEM_LOAD_DEFAULT_SYMBOLS = "Load default symbols";
	private const string SETTINGITEM_DISPLAY_EXPIRED_FUTURE_CONTRACTS = "Display expired future contracts";
	private const string SETTINGITEM_DISPLAY_NON_ACTIVE_ACCOUNTS = "Display non-active accounts";
	private const string LINK_ORDERS_FAILED = "Link orders Failed";

	#region Welteno configuration files

	private static readonly WeltenoConnectionConfigParcer rApiConfigStorage = new();
	#endregion

	#region Caches queue

	private readonly ConcurrentQueue<AlertInfo> alertInfoQueue = new();

	#endregion

	private const string GENERATED_FROM_LEVEL1 = "generated_from_level1";

	#region Requests identifiers

	/// <summary>
	/// Upper bound on the number of bars in one history request.
	/// </summary>
	private const int MAX_BARSCOUNT = 10000;
	/// <summary>
	/// Counter for request identifiers; update it atomically when several requests may run at once.
	/// </summary>
	private long requestId;

	#endregion

	#region Caches

	/// <summary>
	/// Pending response waiters keyed by request, completed when the matching callback arrives.
	/// </summary>
	private readonly ConcurrentDictionary<object
		, ResponseWaiterBase> responcesCache = [];

	#region Vendor

	private string[] allowedExchanges;

	#endregion

	#region Symbols Cache

	/// <summary>
	/// Reference data keyed by full symbol name.
	/// </summary>
	private readonly ConcurrentDictionary<string /*full symbol name*/, RefDataInfo>
		rSymbolsCache = [];

	#endregion

	#region Accounts Cache

	private readonly ConcurrentDictionary<string /* account ID*/, AccountInfo>
		rAccountsCache = [];

	#endregion

	/// <summary>
	/// Flags currently subscribed for each symbol, so a new request can be compared with what is
	/// already active.
	/// </summary>
	private readonly ConcurrentDictionary<string /*symbol name*/, SubscribtionInfo> currentSubscribtionFlags = [];
	private TradeRouteListInfo tradeRouteListInfo;
	#region Positions

	/// <summary>
	/// Keyed by the instrument name joined with the account number, so one instrument held in
	/// several accounts keeps a separate profit/loss entry per account.
	/// </summary>
	private readonly ConcurrentDictionary<string /*Instrument Name + Account number*/, PnlInfo> positionsPnlCache = [];

	//Used for reservation positions. When creating a position by level 1 data we pass real size but reservation positions should have a 0 size
	private readonly ConcurrentDictionary<string /*Instrument Name + Account number*/, long> positionsCurrentSizeCache =
		[];


	#endregion

	#region Orders

				//We need to use a non standard TIFF strategy cause the welteno api is returning actually status for the order and we don't have 
	//OnExecution cb
	private readonly ConcurrentDictionary<string /*order id*/, TimeInForce> orderStatusTiffCache = [];
	#endregion

	#region Level 2

	//We need to store last quotes data, cause the welteno api doesn't return these values. Built an integrated quote, using it for OnBidChanged and OnAskChanged calls
	private readonly ConcurrentDictionary<string /*SymbolID */, Quote> lastQuotesCache = [];
	//The storage is used because this source requires the "aggregated" book builded from multiple streams.
	//(base symbol name == original symbol arrived )
	private readonly ConcurrentDictionary<string /*baseSymbolName*/, HashSet<string>> level2AliasMap;


	#endregion

	#region brackets and ocos

	/// <summary>
	/// Key is the bracket id plus "_" plus the order type, so each leg of one bracket gets its own
	/// entry.
	/// </summary>
	private readonly ConcurrentDictionary<string /*bracket id + "_" + orderType*/, BracketInfo> bracketInfoCache; //bracket id + "_" + orderType ; linked order id (we need only id cause objects are same) map

	/// <summary>
	/// Holds only children of parent orders whose oco flag is false; children with the flag set are
	/// grouped through ocoGroupIdCache instead.
	/// </summary>
	private readonly ConcurrentDictionary<string /*OrderID: using for store children of parent orders with  ocoFlag = false */, LineInfo> ordersCache;

	/// <summary>
	/// Maps a group key to an order id for children whose oco flag is true; the key differs by
	/// order source, so lookups must build it the same way it was stored.
	/// </summary>
	private readonly
		ConcurrentDictionary<
			string /*parentOrderID or order's accountName + orderType + orderSide + orderFlags (or trueTrade from RDP) if order from RDP;
																*using for store children of order with ocoFlag = true  */,
			string>
		ocoGroupIdCache;
	#endregion

	#region PnL and trade events calculation

	/// <summary>
	/// Per-symbol queues, kept in arrival order, that pair profit/loss items with the trades that
	/// close a position.
	/// </summary>
	private readonly
		ConcurrentDictionary<string /*symbol*/, Queue<PnLItem>> pnlForClosingTradesPerSymbolCache = [];

	private readonly
		ConcurrentDictionary<string /*symbol*/, Queue<MessageTrade>> closingTradesPerSymbolCache = [];
	private readonly
		ConcurrentDictionary<string /*Account name*/, double /*Balance*/> accountBalancesCache = [];
	#endregion

	#region Quotes

	/// <summary>
	/// In-memory last-trade storage kept per symbol id.
	/// </summary>
	private readonly
		ConcurrentDictionary<string /*SymbolID */, QuotesInMemoryStorage<Last>>
		lastStorages = [];
	/// <summary>
	/// A plain Dictionary, unlike most caches here, so concurrent access must be guarded by the
	/// caller.
	/// </summary>
	private readonly Dictionary<string, long> lastTimeCache = [];

	#endregion

	#region Historical data flag

	/// <summary>
	/// A plain Dictionary keyed by symbol name; callers must serialize access to it.
	/// </summary>
	private readonly Dictionary<string /*symbol name*/, IList<IHistoryItem>> tradesCache = [];

	#endregion

	#region Market Depth

	/// <summary>
	/// Symbol ids listed here no longer get a depth book built from level 1 quotes.
	/// </summary>
	private readonly HashSet<string> stopGenerateLeve2FromLevel1SymbolIds = [];
	#endregion

	/// <summary>
	/// Option symbols subscribed per underlying; the HashSet values are not thread-safe even though
	/// the outer map is.
	/// </summary>
	private readonly ConcurrentDictionary<string /*symbolName*/, HashSet<string>> subscribedOptionsByUnderlyings =
		new();

	private readonly ConcurrentDictionary<string /*symbolName*/, object> subscribedContextsByUnderlyings = new();

	#endregion
	private AccountListInfo loadedAccounts;

	private string cachedUserName;
	private bool cachedIsLive;
	private string cachedBrandName;
	private UsersAuditManager userAudit;

	private UserProfileInfo userProfile;
	#region Cancelation tokens

	/// <summary>
	/// Replaced for each recalculation so that a run still in progress can be cancelled.
	/// </summary>
	private CancellationTokenSource recalculateAllCancelationTokenSource;
	#endregion

	#region Locks
	private readonly object searchSymbolsRequestLockObject = new();
	private bool enableWeltenoLogs;
	private bool loadDefaultSymbols;
	private bool displayExpiredFutureContracts;
	private bool generateFakeSymbols;
	/// <summary>
	/// Serializes trading operations such as placing, modifying and cancelling orders.
	/// </summary>
	private readonly object tradingOperationLocker = new();
	private bool displayNonActiveAccounts;
	#endregion

	private const string CONNECTION_GROUP_THETRADINGPIT = "TheTradingPit";
	private const string CONNECTION_GROUP_FUNDE_FUTURES_NETWORK = "FundedFuturesNetwork";
	private const string CONNECTION_GROUP_QUANETIX = "DayTraders.com";
	private const string CONNECTION_GROUP_ZENVOMEX = "ZenvoMex";
	private const string CONNECTION_GROUP_PRITENIX = "PriteNix";
	private const string CONNECTION_GROUP_MELLATO = "MellaTo";
	private const string CONNECTION_GROUP_RENRIRO = "RenriRo";
	private const string CONNECTION_GROUP_TELVIFEN = "Telvifen";
	private const string CONNECTION_GROUP_WELTENO_01 = "Welteno_01";
	private const string CONNECTION_GROUP_WELTENO_PAPER_TRADING = "Welteno_Paper_Trading";
	private const string CONNECTION_GROUP_BULENOX = "Bulenox";

	/// <summary>
	/// Connection groups whose id differs from the display name map to these identifiers.
	/// </summary>
	private const string QUANETIX_IB_ID = "DayTraders.com";
	private const string ZENVOMEX_IB_ID = "ZenvoMex";
	private const string PRITENIX_ID = "PriteNix";
	private const string MELLATO_ID = "MellaTo";
	private const string RENRIRO_ID = "RenriRo";
	private const string TELVIFEN_ID = "GooeyTrade";

	#region Rules

	private IWeltenoRulesProvider rulesProvider;
	#endregion

	private const string ACTIVE_ACCOUNT = "active";

	/// <summary>
	/// Set when an account is removed during the session, which means the connection has to be
	/// reconnected.
	/// </summary>
	private bool needRecconectBecauseOfRemovedAccount;
	/// <summary>
	/// Risk settings per account, then per ticker id.
	/// </summary>
	private readonly
		Dictionary<string /*Account*/, Dictionary<string /*Ticker id*/, ProductRmsInfo>> rmsProductsCache = [];

	#region Logging

	private ConnectionLogger debugLogger;

	#endregion
}
