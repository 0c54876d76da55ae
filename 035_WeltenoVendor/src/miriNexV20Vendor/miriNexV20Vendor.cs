/*
 * Connects the trading platform to a miriNex trading server and translates between the platform's
 * messages and the server's protocol objects. GetVendorMetaData defines the OAuth and
 * server-region settings. Connect reads those settings back by group and item name, authorizes the
 * app and the accounts, and fills the account, asset, symbol, position and order dictionaries that
 * later getters and trading calls read. Client events for spots, depth, executions, trailing stops
 * and order errors update those dictionaries and push platform messages. A position's stop-loss
 * and take-profit are shown as synthetic orders whose ids end in "_SL" or "_TP", and two buffered
 * processors manage the conversion-symbol quotes used to express P/L in the deposit currency.
 */
using miriNex.ProtoFiles;
using miriNexV20Vendor.miriNexBusinessObjects;
using Duende.IdentityModel.Jwk;
using Duende.IdentityModel.OidcClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using Account = TradingPlatform.BusinessLayer.Account;
using Broker = miriNexV20Vendor.Broker;
using Consts = miriNexV20Vendor.Consts;
using DayOfWeek = System.DayOfWeek;
using Message = TradingPlatform.BusinessLayer.Integration.Message;
using SettingItemAccount = TradingPlatform.BusinessLayer.SettingItemAccount;
using SettingItemDateTime = TradingPlatform.BusinessLayer.SettingItemDateTime;
using SymbolType = TradingPlatform.BusinessLayer.SymbolType;
using TimeSpan = System.TimeSpan;
using DateTime = System.DateTime;
using TProtoOAErrorRes = miriNex.ProtoFiles.ProtoOAErrorRes;

namespace miriNexV20Vendor
{
	/// <summary>
	/// One instance serves one connection. The readonly quote and subscription dictionaries live
	/// from construction, while the account, symbol, order and position dictionaries are created in
	/// Connect, so getters and event handlers depend on a successful Connect having run first.
	/// </summary>
	public sealed class miriNexV20Vendor : Vendor
	{
		/// <summary>
		/// Also passed as the vendor name to every default connection built by
		/// CreateConnectionInfo.
		/// </summary>
		private const string VENDOR_NAME = "miriNexV20Vendor";
		/// <summary>
		/// Item name of the OAuth setting. Connect looks it up under "ConnectionGroup", so the name
		/// used in the settings list and in Connect must stay the same.
		/// </summary>
		private const string SETTINGS_AUTH = "SETTINGS_AUTH";
		/// <summary>
		/// Server error code that LoadHistory treats as retryable, after a fixed 500 ms pause.
		/// </summary>
		private const string REQUEST_FREQUENCY_EXCEEDED = "REQUEST_FREQUENCY_EXCEEDED";
		/// <summary>
		/// Server error code that LoadHistory also retries, waiting the number of seconds the
		/// server returns in retryAfter.
		/// </summary>
		private const string BLOCKED_PAYLOAD_TYPE = "BLOCKED_PAYLOAD_TYPE";
		/// <summary>
		/// Sent in the OAuth options, to AuthorizeApp and to the client constructor, so all three
		/// use the same application identity.
		/// </summary>
		private const string CLIENT_ID = "<client-id>";
		private const string CLIENT_SECRET = "<client-secret>";
		private const string REDIRECT_URL = "https://www.platform.example/Oauth";
		/// <summary>
		/// Session container id shared by GetSessions and by every forex symbol built in
		/// CreateMessageSymbol; changing it in one place detaches forex symbols from their
		/// sessions.
		/// </summary>
		private const string FOREX_SESSION_ID = "forex_session";

		/// <summary>
		/// Created anew on each Connect and null before that, which SubscribeSymbol and Disconnect
		/// check; Ping and the trading calls dereference it without a check.
		/// </summary>
		private miriNexClient miriNexClient;
		/// <summary>
		/// First key of accountsCache. It is used for all asset, symbol, history and spot requests,
		/// whichever account a position or order belongs to.
		/// </summary>
		private long defaultAccountId;
		/// <summary>
		/// Keyed by ctidTraderAccountId and holding only accounts of the connected broker.
		/// Execution handling updates each account's Balance, RealizedFee and RealizedPnL here.
		/// </summary>
		private Dictionary<long, miriNexAccount> accountsCache;
		private Dictionary<long, ProtoOAAsset> assetsCache;
		/// <summary>
		/// Asset classes by id. They are the symbol groups returned by GetSymbolGroups and the
		/// values that symbolsCategoriesCache points to.
		/// </summary>
		private Dictionary<long, ProtoOAAssetClass> allowedAssetClasses;
		/// <summary>
		/// Holds only symbols that are enabled and that appear in both the light and the full
		/// symbol responses; order builders and history loading look symbols up here.
		/// </summary>
		private Dictionary<long, miriNexSymbol> symbolsCache;
		/// <summary>
		/// Open positions keyed by position id, each tagged with the account id that owns it,
		/// because every account shares this one dictionary.
		/// </summary>
		private Dictionary<long, miriNexPosition> positionsCache;
		/// <summary>
		/// Pending orders keyed by order id. Execution handlers index it directly, so an event for
		/// an order missing here throws KeyNotFoundException.
		/// </summary>
		private Dictionary<long, miriNexOrder> ordersCache;
		/// <summary>
		/// Synthetic stop-loss orders keyed by position id. Their TriggerPrice supplies the
		/// stop-loss when a modify or cancel request leaves it NaN.
		/// </summary>
		private Dictionary<long, MessageOpenOrder> slOrderCache;
		/// <summary>
		/// Synthetic take-profit orders keyed by position id. Their Price supplies the take-profit
		/// when a request leaves it NaN.
		/// </summary>
		private Dictionary<long, MessageOpenOrder> tpOrderCache;
		private DayBarMessageFromHistoryCreator dayBarMessageCreator;
		/// <summary>
		/// Cancels the RecalculateAll loop that OnConnected starts.
		/// </summary>
		private CancellationTokenSource recalculateAllCancelationTokenSource;
		/// <summary>
		/// Maps a symbol category id to its allowed asset class, from which CreateMessageSymbol
		/// takes the group id and SymbolType.
		/// </summary>
		private Dictionary<long, ProtoOAAssetClass> symbolsCategoriesCache;
		private Broker broker;
		/// <summary>
		/// Time of the last account push in RecalculateAll. It is compared against a one-second
		/// interval.
		/// </summary>
		private DateTime lastAccountUpdatedTime;
		/// <summary>
		/// Latest bid per symbol id from spot events. It keeps the last value when an event carries
		/// only the ask, and feeds P/L conversion and market-range base prices.
		/// </summary>
		private readonly Dictionary<long, double> bidsBySymbolCache;
		/// <summary>
		/// Latest ask per symbol id, kept the same way as the bids.
		/// </summary>
		private readonly Dictionary<long, double> asksBySymbolCache;
		/// <summary>
		/// Depth quotes keyed by the string form of the depth item id, so a deletion can close and
		/// push the same quote object that was added.
		/// </summary>
		private readonly Dictionary<string, Level2Quote> level2Cache;
		/// <summary>
		/// Used as a set: values are always null, and keys are the symbols that have a terminal
		/// quote subscription.
		/// </summary>
		private readonly Dictionary<long, miriNexSymbol> terminalQuoteSubscribedSymbolsCache;
		/// <summary>
		/// Used as a set of conversion symbols subscribed only for P/L. SubscribeSymbol and
		/// UnSubscribeSymbol check it so that spots shared with a terminal subscription are neither
		/// requested twice nor dropped early.
		/// </summary>
		private readonly Dictionary<long, miriNexSymbol> pnlSubscribedConversionSymbolsCache;
		/// <summary>
		/// Buffers positions whose conversion symbol still has to be resolved; each is handled by
		/// AddPositionProcessor_OnProcess.
		/// </summary>
		private readonly ActionBufferProcessor addPositionProcessor;
		/// <summary>
		/// Buffers closed positions for removal from positionsCache and release of their conversion
		/// subscription.
		/// </summary>
		private readonly ActionBufferProcessor removePositionProcessor;
		/// <summary>
		/// UTC time of day at which the forex session opens and closes. It stays zero if the time
		/// zone lookup fails.
		/// </summary>
		private TimeSpan forexSessionTimeStart;

		/// <summary>
		/// Builds the static description the platform uses to list default connections and to
		/// render the settings form before any vendor instance exists. The OAuth options allow a
		/// token clock skew of five minutes plus the absolute gap between platform time and the
		/// system clock. They also supply the authorize and token endpoints and an empty key set
		/// directly, so no discovery request is made.
		/// </summary>
		public static VendorMetaData GetVendorMetaData()
		{
			return new VendorMetaData
			{
				VendorName = VENDOR_NAME,
				GetDefaultConnections = () => new List<ConnectionInfo>
				{
					CreateConnectionInfo("miriNex™ Gateway", "mirinex.svg", new List<ConnectionInfoLink>
						{
							new ConnectionInfoLink
							{
								Text = "Register account", URL = "https://id.mirinex.com/login?app_id=connect&popup=1"
							}
						}),
					CreateConnectionInfo("IC Markets", "icmarkets.svg"),
					CreateConnectionInfo("Pepperstone", "pepperstone.svg")
				},
				GetConnectionParameters = () =>
				{
					// settings for OAuth request. https://openapi.mirinex.com/apps/my-apps
					var options = new OidcClientOptions
					{
						Authority = string.Empty,
						ClientId = CLIENT_ID,
						ClientSecret = CLIENT_SECRET,
						RedirectUri = REDIRECT_URL,
						PostLogoutRedirectUri = REDIRECT_URL,
						Scope = string.Join(
						   " ",
						   new[] { "trading" }),
						ClockSkew = System.TimeSpan.FromMinutes(5) + (Core.Instance.TimeUtils.DateTimeUtcNow - System.DateTime.UtcNow).Duration(),
						//disable discovery from authority server
						ProviderInformation = new ProviderInformation
						{
							IssuerName = "miriNex",
							AuthorizeEndpoint = "https://connect.teldalio.com/apps/auth",
							TokenEndpoint = "https://connect.teldalio.com/apps/token",
							KeySet = new JsonWebKeySet()
						}
					};

					// Server region selector whose choices are the keys of Consts.ServersList.
					// Connect falls back to "Europe 2" when the stored value is not one of them.
					var additionalSettings = new List<SettingItem>
					{
						new SettingItemGroup(
							"AdditionalParametersGroup",
							new List<SettingItem>
							{
								new SettingItemSelector("ServersList", "Europe 2", Consts.ServersList.Keys.ToArray())
								{
									Text = loc._("Server region")
								}
							}
						)
					};

					// Connect reads this group by the paths ("ConnectionGroup", CONNECTION) for
					// the Demo/Real radio and ("ConnectionGroup", SETTINGS_AUTH) for the OAuth
					// result, so group and item names must match there.
					var res = new List<SettingItem>()
					{
						new SettingItemGroup(
							"ConnectionGroup",
							new List<SettingItem>()
							{
								new SettingItemRadioLocalized(
									CONNECTION,
									new SelectItem(CONNECTION_DEMO, CONNECTION_DEMO),
									new List<SelectItem>()
									{
										new SelectItem(CONNECTION_DEMO, CONNECTION_DEMO),
										new SelectItem(CONNECTION_REAL, CONNECTION_REAL)
									}),
								new SettingItemOAuth(
									SETTINGS_AUTH,
									new OAuthResult(),
									options)
							}),
					};

					// The region group follows the connection group, which sets the order on the
					// form.
					res.AddRange(additionalSettings);

					return res;
				}
			};
		}

		/// <summary>
		/// Creates the dictionaries that outlive a single connection and wires the two position
		/// processors, which Connect starts and Disconnect stops. It also computes the forex
		/// session start from Eastern time.
		/// </summary>
		public miriNexV20Vendor()
		{
			this.bidsBySymbolCache = new Dictionary<long, double>();
			this.asksBySymbolCache = new Dictionary<long, double>();
			this.terminalQuoteSubscribedSymbolsCache = new Dictionary<long, miriNexSymbol>();
			this.pnlSubscribedConversionSymbolsCache = new Dictionary<long, miriNexSymbol>();
			this.level2Cache = new Dictionary<string, Level2Quote>();
			this.broker = new Broker();
			this.addPositionProcessor = new ActionBufferProcessor();
			this.addPositionProcessor.OnProcess += this.AddPositionProcessor_OnProcess;
			this.removePositionProcessor = new ActionBufferProcessor();
			this.removePositionProcessor.OnProcess += this.RemovePositionProcessor_OnProcess;
			try
			{
				// FindSystemTimeZoneById throws when the id is unknown on the host. The catch
				// below logs this and leaves forexSessionTimeStart at zero.
				TimeZoneInfo easternZone = TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time");
				if (easternZone != null)
				{
					// The year-1 January date puts the conversion in winter time, so 17:00 Eastern
					// becomes 22:00 UTC, and only the TimeOfDay is kept.
					DateTime dateStartSessionLocal = new DateTime(1, 1, 1, 17, 0, 0);
					this.forexSessionTimeStart = TimeZoneInfo.ConvertTimeToUtc(dateStartSessionLocal, easternZone).TimeOfDay;
				}
			}
			catch (System.Exception exception)
			{
				Core.Instance.Loggers.Log(exception, loggingLevel: LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Runs the whole login and initial load on the calling thread, in dependency order: app
        /// authorization, account selection, asset classes, assets, categories, symbols, then
        /// positions and orders. Each server call that reports an error ends the attempt with that
        /// error's description. The token is checked between steps so that cancellation fails
        /// early, and any exception becomes a Fail result carrying the inner exception's message
        /// when there is one.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			CheckLicenceMultiAssetVendor();
			var result = new ConnectionResult();
			var requestToken = connectRequestParameters.CancellationToken;
			string cancelMessage = loc._("Connecting was cancelled");
			if (!NetworkInterface.GetIsNetworkAvailable())
				return ConnectionResult.CreateFail(loc._("Network unavailable"));
			if (requestToken.IsCancellationRequested)
				return ConnectionResult.CreateFail(cancelMessage);

			try
			{
				string accessToken = string.Empty;

				var oauthSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", SETTINGS_AUTH);
				// Only an OAuthResult value yields a token. Any other value leaves the token empty
				// and fails the connection below.
				if (oauthSetting != null && oauthSetting.Value is OAuthResult oauthResult)
				{
					accessToken = oauthResult.AccessToken;
				} 
				if (string.IsNullOrEmpty(accessToken))
				{
					return ConnectionResult.CreateFail("Access token is empty");
				}

                // True only when the Real item is selected. The same flag goes to the client
                // constructor and picks the Real endpoint of the region; otherwise the Demo
                // endpoint is used.
                var isDemoServerSelected = false;
				var connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", CONNECTION);
				if (connectionSetting != null)
				{
					if (connectionSetting.Value is SelectItem selectItem)
					{
						if (selectItem.Value is string str)
						{
							isDemoServerSelected = str == CONNECTION_REAL;
						}
					}
				}

				miriNexServerSettingsSet currentServerSettings;
				var additinalSettings = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", "ServersList");
                
				// A missing or unknown region name falls back to "Europe 2", which must exist in
				// Consts.ServersList or the indexer throws and the catch fails the connection.
				if (additinalSettings != null && additinalSettings.Value is string serverName && Consts.ServersList.ContainsKey(serverName))
				{
					currentServerSettings = Consts.ServersList[serverName];
				}
				else
				{
					currentServerSettings = Consts.ServersList["Europe 2"];
				}

				this.miriNexClient = new miriNexClient(CLIENT_ID, isDemoServerSelected, isDemoServerSelected ? currentServerSettings.Real : currentServerSettings.Demo);

                // The handlers are attached before Connect is called, and Disconnect detaches the
                // same five handlers.
                this.miriNexClient.OnSpot += this.MiriNexClient_OnSpot;
				this.miriNexClient.OnExcecution += this.MiriNexClient_OnExecution;
				this.miriNexClient.OnOrderError += this.MiriNexClient_OnOrderError;
				this.miriNexClient.OnDepth += this.MiriNexClient_OnDepth;
				this.miriNexClient.OnTrailingChanged += this.MiriNexClient_OnTrailingChanged;

                this.miriNexClient.Connect(requestToken);

				// Fails when authorization returns false or reports an error. The description
				// passed on can be null when false comes back without an error object.
				if (!this.miriNexClient.AuthorizeApp(
						CLIENT_ID,
						CLIENT_SECRET,
						requestToken,
						out TProtoOAErrorRes? authorizeError)
					|| authorizeError != null)
				{
                    return ConnectionResult.CreateFail(authorizeError?.Description);
				}

				// Lists the account ids that the OAuth access token grants; only the reported
				// error ends the connection here.
				var accountsIds = this.miriNexClient.GetAlowedAccountIDs(accessToken, requestToken, out TProtoOAErrorRes? accListError);
				if (accListError != null)
                {
                    return ConnectionResult.CreateFail(accListError.Description);
				}

				if (requestToken.IsCancellationRequested)
					return ConnectionResult.CreateFail(cancelMessage);

				var traders = new List<ProtoOATrader>();

				// Accounts whose authorization fails, or whose trader info comes back null, are
				// skipped silently instead of failing the connection.
				foreach (var accountsId in accountsIds)
				{
					if (this.miriNexClient.AuthorizeAccount(accountsId, accessToken, requestToken, out TProtoOAErrorRes? accountAuthorizeError))
					{
						var trader = this.miriNexClient.GetTraderAccountInfo(accountsId, requestToken, out TProtoOAErrorRes? traderError);
  
                        if (trader != null)
						{
							traders.Add(trader);
						}
                            
                    }
				}

				// ShouldSerializebrokerName reports whether the broker name field was sent. If no
				// trader carries it, the API is treated as not activated.
				if (traders.All(a => !a.ShouldSerializebrokerName()))
				{
					return ConnectionResult.CreateFail("API is not activated, to enable it please log in web terminal and then try again");
				}

				traders = traders.Where(a => a.ShouldSerializebrokerName()).ToList();
				if (traders.Count == 0)
				{
					return ConnectionResult.CreateFail("Can't to get allowed accounts from server");
				}

				// The first trader's broker wins. When the traders span several brokers the user
				// gets a refusal message naming the connected broker, and the accounts of the
				// other brokers are dropped on the next line.
				this.broker = miriNexV20Vendor.GetBrokerFromAccount(traders.First());
				if (traders.Select(x => x.brokerName).Distinct().Count() > 1)
				{
					this.PushMessage(MessageDealTicket.CreateRefuseDealTicket("You choose more than one broker. \"" + this.broker.BrokerName + "\" was connected."));
				}

				// ToDictionary throws on a duplicate account id, which the catch turns into a
				// failed connection.
				this.accountsCache = traders.Where(a => a.brokerName == this.broker.BrokerName).ToDictionary(k => k.ctidTraderAccountId, v => new miriNexAccount(v));
				var defaultAccountIdKeyPair = this.accountsCache.FirstOrDefault();
				// traders is non-empty at this point, so the first entry is a real account id of
				// the connected broker.
				this.defaultAccountId = defaultAccountIdKeyPair.Key;
				if (requestToken.IsCancellationRequested)
					return ConnectionResult.CreateFail(cancelMessage);

				// The processors start before positions are loaded, so the GetPositions call that
				// follows a connect can push into them.
				this.addPositionProcessor.Start();
				this.removePositionProcessor.Start();

				this.allowedAssetClasses = new Dictionary<long, ProtoOAAssetClass>();
				// Asset classes, assets, categories and symbols are all requested for the default
				// account only, and the results are shared by every account.
				var assetClasses = this.miriNexClient.GetAssetClasses(this.defaultAccountId, requestToken, out TProtoOAErrorRes? assetClassesError);
                if (assetClassesError != null)
                {
                    return ConnectionResult.CreateFail(assetClassesError.Description);
				}

                foreach (var assetClass in assetClasses)
				{
					// A repeated asset class id overwrites the earlier entry instead of throwing.
					this.allowedAssetClasses[assetClass.Id] = assetClass;
				}
				if (requestToken.IsCancellationRequested)
					return ConnectionResult.CreateFail(cancelMessage);

				var assets = this.miriNexClient.GetAssets(this.defaultAccountId, requestToken, out TProtoOAErrorRes? assetsError);
				// An empty or null asset list fails the connection even when no error object was
				// returned.
				if (assets == null || assets.Count == 0)
				{
					return ConnectionResult.CreateFail("Can't to get allowed assets from server");
				}

                this.assetsCache = assets.ToDictionary(k => k.assetId, v => v);
				if (assetsError != null)
				{
                    return ConnectionResult.CreateFail(assetsError.Description);
				}
				if (requestToken.IsCancellationRequested)
					return ConnectionResult.CreateFail(cancelMessage);

				this.symbolsCategoriesCache = new Dictionary<long, ProtoOAAssetClass>();
				// A null category list counts as empty. Categories whose asset class is not
				// allowed are left out, so their symbols get no group and no SymbolType.
				var categories = this.miriNexClient.GetCategories(this.defaultAccountId, requestToken, out TProtoOAErrorRes? categoriesError) ?? new List<ProtoOASymbolCategory>();
                foreach (var category in categories)
				{
					if (this.allowedAssetClasses.ContainsKey(category.assetClassId))
					{
						this.symbolsCategoriesCache[category.Id] = this.allowedAssetClasses[category.assetClassId];
					}
				}

                this.symbolsCache = new Dictionary<long, miriNexSymbol>();
				var lightSymbols = this.miriNexClient.GetLightSymbolsList(this.defaultAccountId, requestToken, out TProtoOAErrorRes? symbolsError);
                if (symbolsError != null)
                {
                    return ConnectionResult.CreateFail(symbolsError.Description);
				}

				// Disabled symbols are dropped before the full-symbol request, so they never reach
				// symbolsCache.
				lightSymbols = lightSymbols.Where(s => s.Enabled).ToList();

				var symbols = this.miriNexClient.GetFullSymbols(this.defaultAccountId, lightSymbols, requestToken, out TProtoOAErrorRes? fullSymbolsError);
				if (fullSymbolsError != null)
                {
                    return ConnectionResult.CreateFail(fullSymbolsError.Description);
				}

                // ToDictionary throws if the server returns the same symbol id twice, and the
                // catch turns that into a failed connection.
                var lightSymbolDict = lightSymbols.ToDictionary(x => x.symbolId, y => y);
				var protoSymbols = symbols.ToDictionary(x => x.symbolId, y => y);

				foreach (var kv in lightSymbolDict)
				{
					// A light symbol missing from the full response is skipped, because both parts
					// are needed to build a miriNexSymbol.
					if (!this.symbolsCache.ContainsKey(kv.Key) && protoSymbols.ContainsKey(kv.Key))
					{
						this.symbolsCache[kv.Key] = new miriNexSymbol(kv.Value, protoSymbols[kv.Key]);
					}
				}

				// The order and SL/TP dictionaries start empty on every connect. The SL/TP ones
				// fill later, in GetPendingOrders and in execution events.
				this.positionsCache = new Dictionary<long, miriNexPosition>();
				this.ordersCache = new Dictionary<long, miriNexOrder>();
				this.slOrderCache = new Dictionary<long, MessageOpenOrder>();
				this.tpOrderCache = new Dictionary<long, MessageOpenOrder>();

				foreach (var account in this.accountsCache.Values)
				{
					// Positions and orders are loaded per account and tagged with that account id,
					// because all accounts share the same dictionaries.
					var (positions, orders) = this.miriNexClient.GetCurrentPositionsOrdersList(account.Trader.ctidTraderAccountId, requestToken, out TProtoOAErrorRes? postionsListError);
                    if (postionsListError != null)
                    {
                        return ConnectionResult.CreateFail(postionsListError.Description);
					}
						
					// Cancellation here only stops loading; the dictionaries filled so far stay,
					// and the result built so far is returned.
					if (requestToken.IsCancellationRequested)
						break;

					foreach (var position in positions)
					{
						var miriNexPosition = new miriNexPosition {AccountId = account.CtidTraderAccountId, MetaData = position};
						this.positionsCache[miriNexPosition.MetaData.positionId] = miriNexPosition;
						if (requestToken.IsCancellationRequested)
							break;
					}

					foreach (var order in orders)
					{
						this.ordersCache[order.orderId] = new miriNexOrder {AccountId = account.CtidTraderAccountId, MetaData = order};
						if (requestToken.IsCancellationRequested)
							break;
					}
				}
			}
			catch (Exception ex)
			{
				result.State = ConnectionState.Fail;
				result.Message = ex.InnerException?.Message ?? ex.Message;
			}

			return result;
		}

		/// <summary>
		/// Runs after a successful Connect. Both the background account loop and the day bar
		/// creator read the dictionaries that Connect filled.
		/// </summary>
		public override void OnConnected(CancellationToken token)
		{
			base.OnConnected(token);

			this.recalculateAllCancelationTokenSource = new CancellationTokenSource();
			this.lastAccountUpdatedTime = Core.Instance.TimeUtils.DateTimeUtcNow;
			var rAllToken = this.recalculateAllCancelationTokenSource.Token;
			// The same token goes to StartNew and to RecalculateAll, so Cancel in Disconnect stops
			// the loop.
			Task.Factory.StartNew(() => this.RecalculateAll(rAllToken), rAllToken);

			// Day bars are built from this vendor's own LoadHistory and pushed through
			// PushMessage, using a single generation thread.
			this.dayBarMessageCreator = new DayBarMessageFromHistoryCreator()
			{
				LoadHistory = this.LoadHistory,
				PushMessage = this.PushMessage,
				GenerationThreadsCount = 1
			};
			this.dayBarMessageCreator.Initialize();
        }

        /// <summary>
        /// The order matters: accounts are unauthorized while the session is still up, then the
        /// session is closed and its handlers removed, and then the local helpers stop. The quote
        /// caches are cleared, while the terminal and P/L subscription sets are left as they are.
        /// </summary>
        public override void Disconnect()
		{
			if (this.miriNexClient != null)
			{
				// Unauthorizing is attempted only on an active session, and its errors are
				// discarded.
				if (this.miriNexClient.IsSessionActive && this.accountsCache != null)
				{
					foreach (var account in this.accountsCache)
					{
						this.miriNexClient.UnauthorizeAccount(account.Key, CancellationToken.None, out _);
					}
				}

				this.miriNexClient.Disconnect();
				this.miriNexClient.OnExcecution -= this.MiriNexClient_OnExecution;
				this.miriNexClient.OnSpot -= this.MiriNexClient_OnSpot;
				this.miriNexClient.OnOrderError -= this.MiriNexClient_OnOrderError;
				this.miriNexClient.OnDepth -= this.MiriNexClient_OnDepth;
				this.miriNexClient.OnTrailingChanged -= this.MiriNexClient_OnTrailingChanged;
			}

			this.dayBarMessageCreator?.Dispose();
			this.addPositionProcessor?.Stop();
			this.removePositionProcessor?.Stop();

			this.asksBySymbolCache.Clear();
			this.bidsBySymbolCache.Clear();
			this.level2Cache.Clear();

			// Stops RecalculateAll; the pending delay in that loop then ends with a cancellation
			// exception inside its task.
			this.recalculateAllCancelationTokenSource?.Cancel();
			base.Disconnect();
		}

		/// <summary>
		/// Both the state and the round-trip time come from the client created by Connect.
		/// </summary>
		public override PingResult Ping()
		{
			return new PingResult
			{
				State = this.miriNexClient.IsSessionActive ? PingEnum.Connected : PingEnum.Disconnected,
				RoundTripTime = this.miriNexClient.RoundTripTime
			};
		}

		/// <summary>
		/// Returns one MessageAccount per cached account, with live counts and P/L computed by
		/// CreateMessageAccount.
		/// </summary>
		public override IList<MessageAccount> GetAccounts(CancellationToken token)
		{
			var result = new List<MessageAccount>();
			foreach (var cAccount in this.accountsCache.Values)
			{
				MessageAccount messageAccount = CreateMessageAccount(cAccount);
				result.Add(messageAccount);
			}
			return result;
		}

		/// <summary>
		/// Fixed trading capabilities: no stop-loss trailing, change to market and position
		/// reversal allowed, and StopLimit orders neither placed nor modified. The order-id flag
		/// matches PlaceOrder returning the order id in its result.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>()
					   {
							   new MessageRule { Name = "Allow SL Trailing", Value = false },
							   new MessageRule { Name = "Allow change to market", Value = true },
							   new MessageRule { Name = "Allow reverse position", Value = true },
							   new MessageRule { Name = "Allow trading", OrderTypeId = "StopLimit", Value = false },
							   new MessageRule { Name = "Allow modify order", OrderTypeId = "StopLimit", Value = false },
							   new MessageRule { Name = "PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID", Value = true }
					   };
		}

		public override IList<MessageSymbol> GetSymbols(CancellationToken token)
		{
			var symbols = new List<MessageSymbol>();
			foreach (var miriNexSymbol in this.symbolsCache.Values)
			{
				symbols.Add(CreateMessageSymbol(miriNexSymbol));
			}
			return symbols;
		}

		/// <summary>
		/// Group ids are asset class ids, the same ids that CreateMessageSymbol assigns as GroupId.
		/// Asset classes whose names are in the broker's excluded list are left out.
		/// </summary>
		public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
		{
			var result = new List<MessageSymbolGroup>();

			foreach (var assetClass in this.allowedAssetClasses)
			{
				if (!this.broker.ExcludedGroups.Contains(assetClass.Value.Name))
				{
					result.Add(new MessageSymbolGroup { Id = assetClass.Value.Id.ToString(), GroupName = assetClass.Value.Name });
				}
			}

			return result;
		}

		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes
			{
				SymbolTypes = new List<SymbolType>()
					   {
						SymbolType.Forex, SymbolType.Crypto, SymbolType.Futures,
						SymbolType.Index, SymbolType.Stock, SymbolType.Cfd, SymbolType.Option
					}
			};
		}

		/// <summary>
		/// Every cached asset becomes a MessageAsset with the fixed 0.01 minimum change set in
		/// CreateAssetMessage.
		/// </summary>
		public override IList<MessageAsset> GetAssets(CancellationToken token)
		{
			var result = new List<MessageAsset>();

			foreach (var asset in this.assetsCache)
			{
				result.Add(CreateAssetMessage(asset.Value));
			}

			return result;
		}

		/// <summary>
		/// The connected broker is the only exchange, and every symbol refers to it through the
		/// broker Id.
		/// </summary>
		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			var result = new List<MessageExchange>();
			result.Add(CreateMessageExchange(this.broker));
			return result;
		}

		/// <summary>
		/// Non-numeric symbol ids, a missing client and an inactive session are all ignored without
		/// a message.
		/// </summary>
		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!long.TryParse(parameters.SymbolId, out long symbolId))
				return;

			if (this.miriNexClient == null || this.miriNexClient.IsSessionActive == false)
				return;

			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Terminal:

					// When a P/L conversion subscription already delivers spots for this symbol, a
					// second server subscription is skipped.
					if (!this.pnlSubscribedConversionSymbolsCache.ContainsKey(symbolId))
						this.miriNexClient.SubscribeSpots(this.defaultAccountId, symbolId, parameters.CancellationToken, out _);

					// Only the first terminal subscription for a symbol starts building its day
					// bar from bid history.
					if (!this.terminalQuoteSubscribedSymbolsCache.ContainsKey(symbolId))
					{
						this.terminalQuoteSubscribedSymbolsCache[symbolId] = null;
						this.dayBarMessageCreator.CreateDbFromHistory(parameters.SymbolId, HistoryType.Bid);
					}

					break;
				case SubscribeQuoteType.DOM:
					// A DOMQuote with only the symbol id and the current time is pushed before the
					// depth subscription is requested.
					this.PushMessage(new DOMQuote(parameters.SymbolId, Core.Instance.TimeUtils.DateTimeUtcNow));
					this.miriNexClient.SubscribeLevel2(defaultAccountId, symbolId, parameters.CancellationToken, out TProtoOAErrorRes? error);
					break;
			}
		}

		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!long.TryParse(parameters.SymbolId, out long symbolId))
				return;

			switch (parameters.SubscribeType)
			{
				case SubscribeQuoteType.Terminal:

					if (this.terminalQuoteSubscribedSymbolsCache.ContainsKey(symbolId))
						this.terminalQuoteSubscribedSymbolsCache.Remove(symbolId);

					// Spots stay subscribed while a position still needs this symbol for P/L
					// conversion. Otherwise the subscription ends and the cached bid and ask are
					// dropped.
					if (!this.pnlSubscribedConversionSymbolsCache.ContainsKey(symbolId))
					{
						this.miriNexClient.UnsubscribeSpots(defaultAccountId, symbolId, parameters.CancellationToken, out _);
						bidsBySymbolCache.Remove(symbolId);
						asksBySymbolCache.Remove(symbolId);
					}
					break;
				case SubscribeQuoteType.DOM:
					this.miriNexClient.UnsubscribeLevel2(defaultAccountId, symbolId, parameters.CancellationToken, out _);
					break;
			}
		}

		/// <summary>
		/// Time history is offered only as Bid bars at the listed periods, and tick history only as
		/// BidAsk, downloaded in ten-day steps.
		/// </summary>
		public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
		{
			var metaData = new HistoryMetadata();

			metaData.AllowedAggregations = new[] { "Tick", "Time" };
			metaData.AllowedPeriodsHistoryAggregationTime = new[]
	   {
			Period.MIN1,
			Period.MIN2,
			Period.MIN3,
			Period.MIN4,
			Period.MIN5,
			Period.MIN10,
			Period.MIN15,
			Period.MIN30,
			Period.HOUR1,
			Period.HOUR4,
			Period.HOUR12,
			Period.DAY1,
			Period.WEEK1,
			Period.MONTH1
	   };
			metaData.AllowedHistoryTypesHistoryAggregationTime = new HistoryType[]
	   {
				HistoryType.Bid
	   };
			metaData.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.BidAsk };

			//For tick history
			metaData.DownloadingStep_Tick = TimeSpan.FromDays(10);

            return metaData;
		}

		/// <summary>
		/// Returns items in ascending time order. Ticks and bars are paged backward from the end of
		/// the request, and each page is inserted in front of what is already loaded. Time
		/// aggregations end with a partial last bar built by LoadLastBar. An unknown symbol gives
		/// an empty list, and a non-numeric symbol id makes long.Parse throw.
		/// </summary>
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			var result = new List<IHistoryItem>();

			long instrumentId = long.Parse(requestParameters.SymbolId);
			if (!this.symbolsCache.TryGetValue(instrumentId, out var symbol))
				return result;

			var fromTime = requestParameters.FromTime;
			var toTime = requestParameters.ToTime;

			// A request that ends before 1970 returns nothing. A start before 1970 is clamped to
			// the epoch so that the millisecond timestamps stay non-negative.
			if (toTime.Ticks < DateTime.UnixEpoch.Ticks)
				return result;

			if (fromTime.Ticks < DateTime.UnixEpoch.Ticks)
				fromTime = new DateTime(DateTime.UnixEpoch.Ticks, DateTimeKind.Utc);

			// new DateTimeOffset(DateTime) applies the local offset unless Kind is Utc, so the
			// request times are expected in UTC.
			var fromTimeStamp = new DateTimeOffset(fromTime).ToUnixTimeMilliseconds();
			var toTimeStamp = new DateTimeOffset(toTime).ToUnixTimeMilliseconds();
			var token = requestParameters.CancellationToken;

			switch (requestParameters.Aggregation)
			{
				case HistoryAggregationTick _:
				{
					// Each pass fetches asks and then bids for [fromTimeStamp, currentToTimeStamp]
					// and merges them into temp. The upper bound then moves back to the earliest
					// merged tick.
					bool hasMore = true;
					long currentToTimeStamp = toTimeStamp;

					while (hasMore)
					{
						if (token.IsCancellationRequested)
							return result;

						var temp = new List<IHistoryItem>();

						var askResponse = this.miriNexClient.GetTickHistory(this.defaultAccountId, instrumentId, ProtoOAQuoteType.Ask, fromTimeStamp, currentToTimeStamp, token, out TProtoOAErrorRes? askError);
						if (token.IsCancellationRequested)
							return result;

						if (askError != null)
						{
							// A rate-limit error restarts the whole pass after the wait, and Wait
							// throws if the token is cancelled during the delay. Other errors fall
							// through to the null check.
							if (askError.errorCode == REQUEST_FREQUENCY_EXCEEDED)
							{
								Task.Delay(500, token).Wait(token);
								continue;
							}
							if (askError.errorCode == BLOCKED_PAYLOAD_TYPE)
							{
								Task.Delay((int)askError.retryAfter * 1000, token).Wait(token);
								continue;
							}
						}

						if (askResponse == null)
							return result;

						// A throttled bid request also restarts the pass, so the asks are
						// requested again.
						var bidResponse = this.miriNexClient.GetTickHistory(this.defaultAccountId, instrumentId, ProtoOAQuoteType.Bid, fromTimeStamp, currentToTimeStamp, token, out TProtoOAErrorRes? bidError);
						if (bidError != null)
						{
							if (bidError.errorCode == REQUEST_FREQUENCY_EXCEEDED)
							{
								Task.Delay(500, token).Wait(token);
								continue;
							}
							if (bidError.errorCode == BLOCKED_PAYLOAD_TYPE)
							{
								Task.Delay((int)bidError.retryAfter * 1000, token).Wait(token);
								continue;
							}
						}

						if (bidResponse == null)
							return result;

						if (token.IsCancellationRequested)
							return result;

						var asks = Extensions.CalculateOffsets(askResponse.tickDatas);
						var bids = Extensions.CalculateOffsets(bidResponse.tickDatas);

						// Ticks are merged only when both sides returned data for this pass.
						if (bids != null && bids.Count > 0 && asks != null && asks.Count > 0)
						{
							// One mutable tick carries the latest bid and ask, and a clone is
							// stored at each emission, so the side that did not change keeps its
							// previous price.
							var tick = new HistoryItemTick { BidSize = double.NaN, AskSize = double.NaN };

							// A one-sided update emits a tick only once the other side has been
							// seen, so no stored tick has a NaN bid or ask.
							void addTickFromBid(miriNexTick bid)
							{
								tick.Bid = symbol.FormatSpotPrice(bid.Tick);
								if (!double.IsNaN(tick.Ask))
								{
									tick.TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(bid.Timestamp).Ticks;
									addTick();
								}
							}

							void addTickFromAsk(miriNexTick ask)
							{
								tick.Ask = symbol.FormatSpotPrice(ask.Tick);
								if (!double.IsNaN(tick.Bid))
								{
									tick.TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(ask.Timestamp).Ticks;
									addTick();
								}
							}

							void addTick()
							{
								// Keeps TicksLeft strictly increasing within the pass: a tick at
								// or before the previous one is moved to one tick after it.
								var lastItem = temp.LastOrDefault();
								if (lastItem != null && lastItem.TicksLeft >= tick.TicksLeft)
									tick.TicksLeft = lastItem.TicksLeft + 1;

								temp.Add(tick.Clone() as HistoryItemTick);
							}

							// Two-pointer merge by timestamp. Example: bids at 1 and 3 with asks
							// at 2 and 3 emit nothing at 1 (the ask is still NaN), a tick at 2
							// with the bid from 1, and one tick at 3 with both prices.
							int bidIndex = 0;
							int askIndex = 0;
							while (bidIndex < bids.Count || askIndex < asks.Count)
							{
								if (token.IsCancellationRequested)
									break;

								miriNexTick bidTick = bidIndex < bids.Count ? bids[bidIndex] : null;
								miriNexTick askTick = askIndex < asks.Count ? asks[askIndex] : null;

								if (bidTick == null)
								{
									addTickFromAsk(askTick);
									askIndex++;
								}
								else if (askTick == null)
								{
									addTickFromBid(bidTick);
									bidIndex++;
								}
								else if (bidTick.Timestamp == askTick.Timestamp)
								{
									tick.TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(bidTick.Timestamp).Ticks;
									tick.Bid = symbol.FormatSpotPrice(bidTick.Tick);
									tick.Ask = symbol.FormatSpotPrice(askTick.Tick);
									addTick();
									bidIndex++;
									askIndex++;
								}
								else if (bidTick.Timestamp < askTick.Timestamp)
								{
									addTickFromBid(bidTick);
									bidIndex++;
								}
								else
								{
									addTickFromAsk(askTick);
									askIndex++;
								}
							}
						}

						if (token.IsCancellationRequested)
							return result;

						// Paging stops as soon as either side reports no more data.
						hasMore = askResponse.hasMore && bidResponse.hasMore;
						// The next pass ends at the time of the earliest tick merged in this pass.
						if (temp.Count > 0)
							currentToTimeStamp = new DateTimeOffset(temp.First().TimeLeft).ToUnixTimeMilliseconds();

						// Older pages go in front, which keeps the result ascending.
						result.InsertRange(0, temp);
					}
					break;
				}
				case HistoryAggregationTime historyAggregationTime:
				{
					// Splits the request into windows no longer than GetMaxTimeRange allows for
					// the period. An unsupported period gives no windows and therefore no bars.
					var ranges = SeparateToAllowedRanges(fromTimeStamp, toTimeStamp, historyAggregationTime.Period);
					var protoPeriod = Extensions.ToProto(historyAggregationTime.Period);

					for (int rangeIndex = 0; rangeIndex < ranges.Count; rangeIndex++)
					{
						var range = ranges[rangeIndex];
						long rangeFrom = range.From;
						long rangeTo = range.To;
						bool hasMore = true;
						var rangeItems = new List<IHistoryItem>();

						// Pages backward inside the window: after each page the upper bound moves
						// to one period before the page's first bar, until that bound reaches
						// rangeFrom.
						while (hasMore)
						{
							var bars = this.miriNexClient.GetBarHistory(this.defaultAccountId, instrumentId, protoPeriod, rangeFrom, rangeTo, token, out TProtoOAErrorRes? barsError);
							if (barsError != null)
							{
								if (barsError.errorCode == REQUEST_FREQUENCY_EXCEEDED)
								{
									Task.Delay(500, token).Wait(token);
									continue;
								}
								if (barsError.errorCode == BLOCKED_PAYLOAD_TYPE)
								{
									Task.Delay((int)barsError.retryAfter * 1000, token).Wait(token);
									continue;
								}
							}

							// Errors that are not retried, and empty pages, end only the current
							// window, not the whole request.
							if (bars == null || bars.Count == 0)
								break;

							var pageItems = new List<IHistoryItem>();
							for (int barIndex = 0; barIndex < bars.Count; barIndex++)
							{
								var item = CreateBarMessage(bars[barIndex], symbol);
								// A weekly bar that does not start on Monday is moved to the next
								// day's midnight; for example, a Sunday bar then starts on Monday.
								if (protoPeriod == ProtoOATrendbarPeriod.W1 && item.TimeLeft.DayOfWeek != DayOfWeek.Monday)
									item.TicksLeft = item.TimeLeft.Date.AddDays(1).Ticks;

								pageItems.Add(item);
							}

							// A page whose first bar is later than rangeFrom means older bars may
							// remain. Example with H1 bars: a first bar at 10:00 sets rangeTo to
							// 09:00 for the next page.
							if (DateTimeExtensions.ToUnixMilliseconds(pageItems[0].TimeLeft) > rangeFrom)
							{
								rangeTo = DateTimeExtensions.ToUnixMilliseconds(pageItems[0].TimeLeft.AddTicks(-historyAggregationTime.Period.Ticks));
								hasMore = rangeFrom < rangeTo;
							}
							else
							{
								hasMore = false;
							}

							rangeItems.InsertRange(0, pageItems);
						}

						// Windows run oldest first, so appending each window keeps the result
						// ascending.
						result.AddRange(rangeItems);
					}

					// lastLoadedTicks becomes the open time of the bar after the last loaded one,
					// or fromTime when nothing was loaded.
					long periodTicks = historyAggregationTime.Period.Ticks;
					long lastLoadedTicks = fromTime.Ticks;
					if (result.Count > 0)
					{
						// Months differ in length, so the next bar time is found by adding whole
						// months. A bar at 1 January looks at 2 January, adds 31 days and lands on
						// 1 February; this step repeats PeriodMultiplier times.
						if (historyAggregationTime.Period.BasePeriod == BasePeriod.Month)
						{
							lastLoadedTicks = result.Last().TicksLeft;
							for (int monthIndex = 0; monthIndex < historyAggregationTime.Period.PeriodMultiplier; monthIndex++)
							{
								var nextDay = new DateTime(lastLoadedTicks + TimeSpan.TicksPerDay, DateTimeKind.Utc);
								lastLoadedTicks += TimeSpan.TicksPerDay * DateTime.DaysInMonth(nextDay.Year, nextDay.Month);
							}
						}
						else
						{
							lastLoadedTicks = result.Last().TicksLeft + periodTicks;
						}
					}

					// Nothing is left to build when the next bar would open at or after the
					// requested end.
					if (lastLoadedTicks >= requestParameters.ToTime.Ticks)
						break;

					var lastBars = this.LoadLastBar(requestParameters, lastLoadedTicks);
					if (lastBars == null)
						break;

					// Only aggregated bars strictly later than the last loaded bar are appended,
					// so the last fetched bar is not duplicated.
					var lastTime = result.LastOrDefault()?.TimeLeft ?? default(DateTime);
					foreach (var item in lastBars)
					{
						if (item.TimeLeft > lastTime)
							result.Add(item);
					}
					break;
				}
			}

			return result;
		}

		/// <summary>
		/// Builds the bars that follow the last complete one from finer data and aggregates them to
		/// the requested period. Minute periods use ticks, other base periods up to Day use
		/// one-minute bars, and longer periods use daily bars. The tick path never calls back here,
		/// so a week or month request nests at most three LoadHistory calls: day, minute, then
		/// tick.
		/// </summary>
		private IList<IHistoryItem> LoadLastBar(HistoryRequestParameters requestParameters, long lastLoadedTimeTicks)
		{
			if (lastLoadedTimeTicks >= requestParameters.ToTime.Ticks)
				return null;

			if (!(requestParameters.Aggregation is HistoryAggregationTime aggregationTime))
				return null;

			// Copies the request, keeping the symbol and end time, and changes only the
			// aggregation and the start.
			var lastBarRequest = new HistoryRequestParameters(requestParameters);
			if (aggregationTime.Period.BasePeriod == BasePeriod.Minute)
				lastBarRequest.Aggregation = new HistoryAggregationTick(aggregationTime.HistoryType);
			else if (aggregationTime.Period.BasePeriod <= BasePeriod.Day)
				lastBarRequest.Aggregation = new HistoryAggregationTime(Period.MIN1, aggregationTime.HistoryType);
			else
				lastBarRequest.Aggregation = new HistoryAggregationTime(Period.DAY1, aggregationTime.HistoryType);

			lastBarRequest.FromTime = new DateTime(lastLoadedTimeTicks, DateTimeKind.Utc);

			var items = this.LoadHistory(lastBarRequest);
			if (items == null || items.Count == 0)
				return null;

			// For weekly requests each daily item is moved to the next day's midnight before
			// aggregation, the same shift that LoadHistory applies to weekly bars not starting on
			// Monday.
			if (aggregationTime.Period.BasePeriod == BasePeriod.Week)
			{
				foreach (var item in items)
					item.TicksLeft = item.TimeLeft.Date.AddDays(1).Ticks;
			}

			// Aggregation is driven by the original request, so the output has the requested
			// period.
			return Core.Instance.HistoryAggregations.CreateHistoryProcessor(requestParameters).AggregateHistory(new HistoryHolder(items, lastBarRequest, 100));
		}

		/// <summary>
		/// Returns the real pending orders plus one synthetic order for each position stop-loss or
		/// take-profit, and refreshes the SL/TP caches on the way. PlaceOrder, ModifyOrder and
		/// CancelOrder later fall back on those cached prices.
		/// </summary>
		public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
		{
			var result = new List<MessageOpenOrder>();

			foreach (var order in this.ordersCache.Values)
			{
				result.Add(this.CreateOpenOrderMessage(order));
			}

			foreach (var position in this.positionsCache.Values)
			{
				if (position.MetaData.HasStopLoss())
				{
					var message = CreateSlTpOrderMessage(position, OrderBehavior.StopLoss);
					this.slOrderCache[position.MetaData.positionId] = message;
					result.Add(message);
				}

				if (position.MetaData.HasTakeProfit())
				{
					var message = CreateSlTpOrderMessage(position, OrderBehavior.TakeProfit);
					this.tpOrderCache[position.MetaData.positionId] = message;
					result.Add(message);
				}
			}

			return result;
		}

		/// <summary>
		/// Each position is also queued for conversion-symbol lookup, so P/L conversion starts once
		/// the platform has asked for positions.
		/// </summary>
		public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
		{
			var result = new List<MessageOpenPosition>();

			foreach (var position in this.positionsCache.Values)
			{
				this.addPositionProcessor?.Push(position);
				MessageOpenPosition message = CreateOpenPositionMessage(position);
				result.Add(message);
			}

			return result;
		}

		/// <summary>
		/// With a PositionId the request changes that position's stop-loss and take-profit instead
		/// of placing an order; otherwise a new order request is built. Success carries the
		/// server's order id, or an empty string when the event has no order.
		/// </summary>
		public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
		{
			var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
			bool isPositionRequest = !string.IsNullOrEmpty(parameters.PositionId);

			if (long.TryParse(parameters.Account.Id, out long accountId))
			{
				ProtoOAExecutionEvent executionEvent;
				string error;

				if (isPositionRequest && long.TryParse(parameters.PositionId, out long positionId))
				{
					double stopLossPrice = parameters.TriggerPrice;
					double takeProfitPrice = parameters.Price;

					// A NaN level means "unchanged": the cached synthetic order supplies it, and
					// when there is none, NaN is passed to the client.
					if (double.IsNaN(stopLossPrice) && this.slOrderCache.ContainsKey(positionId))
						stopLossPrice = this.slOrderCache[positionId].TriggerPrice;

					if (double.IsNaN(takeProfitPrice) && this.tpOrderCache.ContainsKey(positionId))
						takeProfitPrice = this.tpOrderCache[positionId].Price;

					executionEvent = this.miriNexClient.ModifyPositionSLTP(accountId, positionId, stopLossPrice, takeProfitPrice, parameters.CancellationToken, out error);
				}
				else
				{
					// The builder returns null for unparsable ids or an unknown symbol, and
					// ConvertOrderType throws for an unsupported order type id.
					var request = this.CreateNewOrderRequestBuilder(parameters);
					executionEvent = this.miriNexClient.PlaceOrder(request, parameters.CancellationToken, out error);
				}

				if (executionEvent != null)
					result = TradingOperationResult.CreateSuccess(parameters.RequestId, executionEvent.Order?.orderId.ToString() ?? string.Empty);
				else
					result = TradingOperationResult.CreateError(parameters.RequestId, error ?? "Unknown error");
			}

			return result;
		}

		/// <summary>
		/// Three paths: a change to Market cancels the pending order and places a new market order,
		/// a PositionId updates that position's SL/TP, and anything else amends the order itself.
		/// </summary>
		public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
		{
			var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
			bool isPositionRequest = !string.IsNullOrEmpty(parameters.PositionId);
			bool isMarket = parameters.OrderTypeId == "Market";

			if (long.TryParse(parameters.Account.Id, out long accountId))
			{
				ProtoOAExecutionEvent executionEvent;
				string error;

				if (isMarket && long.TryParse(parameters.OrderId, out long orderId))
				{
					// The replacement market order is placed only after the cancel succeeds.
					executionEvent = this.miriNexClient.CancelOrder(accountId, orderId, parameters.CancellationToken, out error);
					if (error != null || executionEvent == null)
						result = TradingOperationResult.CreateError(parameters.RequestId, "Can`t cancel order with Id = " + parameters.OrderId);
					else
						executionEvent = this.miriNexClient.PlaceOrder(this.CreateNewOrderRequestBuilder(parameters), parameters.CancellationToken, out error);
				}
				else if (isPositionRequest && long.TryParse(parameters.PositionId, out long positionId))
				{
					double stopLossPrice = parameters.TriggerPrice;
					double takeProfitPrice = parameters.Price;

					if (double.IsNaN(stopLossPrice) && this.slOrderCache.ContainsKey(positionId))
						stopLossPrice = this.slOrderCache[positionId].TriggerPrice;

					if (double.IsNaN(takeProfitPrice) && this.tpOrderCache.ContainsKey(positionId))
						takeProfitPrice = this.tpOrderCache[positionId].Price;

					executionEvent = this.miriNexClient.ModifyPositionSLTP(accountId, positionId, stopLossPrice, takeProfitPrice, parameters.CancellationToken, out error);
				}
				else
				{
					executionEvent = this.miriNexClient.ModifyOrder(this.CreateModifyOrderRequestBuilder(parameters), parameters.CancellationToken, out error);
				}

				if (executionEvent != null)
					result = TradingOperationResult.CreateSuccess(parameters.RequestId, executionEvent.Order?.orderId.ToString() ?? string.Empty);
				else
					result = TradingOperationResult.CreateError(parameters.RequestId, error ?? result.Message);
			}

			return result;
		}

		/// <summary>
		/// A synthetic SL/TP order is cancelled by resending the position's levels without the one
		/// being cancelled. Any other numeric id is cancelled as a pending order.
		/// </summary>
		public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
		{
			ProtoOAExecutionEvent executionEvent = null;
			string error = null;
			var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
			bool isPositionRequest = !string.IsNullOrEmpty(parameters.Order.PositionId);

			if (long.TryParse(parameters.Order.Account.Id, out long accountId))
			{
				if (isPositionRequest && long.TryParse(parameters.Order.PositionId, out long positionId))
				{
					double stopLossPrice = double.NaN;
					double takeProfitPrice = double.NaN;

					// The id suffix decides which level is dropped. Example: cancelling "123_SL"
					// sends NaN for the stop-loss and the cached take-profit price for position
					// 123.
					if (!parameters.Order.Id.Contains("SL") && this.slOrderCache.ContainsKey(positionId))
						stopLossPrice = this.slOrderCache[positionId].TriggerPrice;

					if (!parameters.Order.Id.Contains("TP") && this.tpOrderCache.ContainsKey(positionId))
						takeProfitPrice = this.tpOrderCache[positionId].Price;

					executionEvent = this.miriNexClient.ModifyPositionSLTP(accountId, positionId, stopLossPrice, takeProfitPrice, parameters.CancellationToken, out error);
				}
				else if (long.TryParse(parameters.Order.Id, out long orderId))
				{
					executionEvent = this.miriNexClient.CancelOrder(accountId, orderId, parameters.CancellationToken, out error);
				}

				if (executionEvent != null)
					result = TradingOperationResult.CreateSuccess(parameters.RequestId, executionEvent.Order?.orderId.ToString() ?? string.Empty);
				else
					result = TradingOperationResult.CreateError(parameters.RequestId, error ?? "Unknown error");
			}

			return result;
		}

		/// <summary>
		/// CloseQuantity is converted with ToMonetary into the server's volume units, and a success
		/// carries the closing order's id.
		/// </summary>
		public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
		{
			var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");

			if (long.TryParse(parameters.Position.Id, out long positionId) && long.TryParse(parameters.Position.Account.Id, out long accountId))
			{
				var executionEvent = this.miriNexClient.ClosePosition(accountId, positionId, Extensions.ToMonetary(parameters.CloseQuantity), parameters.CancellationToken, out string error);

				if (executionEvent != null)
					result = TradingOperationResult.CreateSuccess(parameters.RequestId, executionEvent.Order?.orderId.ToString() ?? string.Empty);
				else
					result = TradingOperationResult.CreateError(parameters.RequestId, error ?? "Unknown error");
			}

			return result;
		}

		/// <summary>
		/// Returns null for positions not in positionsCache. Profit is computed in the quoting
		/// currency and converted to the account currency when a conversion quote is cached. The
		/// results are stored on the position, where CreateMessageAccount sums them into the
		/// account's Net P/L.
		/// </summary>
		public override PnL CalculatePnL(PnLRequestParameters parameters)
		{
			if (!long.TryParse(parameters.PositionId, out long positionId) || !this.positionsCache.TryGetValue(positionId, out var position))
				return null;

			string accountAssetId = parameters.Account.AccountCurrency.Id;
			// Example: a buy opened at 1.1000 and closed at 1.1050, with quantity 10000 and lot
			// size 1, gives a profit of 50.
			double profit = (parameters.Side == Side.Buy ? 1 : -1) * (parameters.ClosePrice - parameters.OpenPrice) * parameters.Quantity * parameters.Symbol.LotSize;

			var pnl = new PnL
			{
				Fee = new PnLItem { AssetID = accountAssetId, Value = position.FullCommisison },
				Swaps = new PnLItem { AssetID = accountAssetId, Value = Extensions.FromMonetary(position.MetaData.Swap) }
			};

			double conversionRate = double.NaN;
			if (position.ConversionSymbol != null)
			{
				// Longs convert at the conversion symbol's bid and shorts at its ask. With no
				// cached quote the rate stays NaN.
				if (parameters.Side == Side.Buy && this.bidsBySymbolCache.ContainsKey(position.ConversionSymbol.symbolId))
					conversionRate = this.bidsBySymbolCache[position.ConversionSymbol.symbolId];
				else if (parameters.Side == Side.Sell && this.asksBySymbolCache.ContainsKey(position.ConversionSymbol.symbolId))
					conversionRate = this.asksBySymbolCache[position.ConversionSymbol.symbolId];
			}

			// Without a rate the P/L stays in the symbol's quoting currency, which the account Net
			// P/L includes only when that currency is the deposit asset.
			if (double.IsNaN(conversionRate))
			{
				pnl.GrossPnL = new PnLItem { AssetID = parameters.Symbol.QuotingCurrency.Id, Value = profit };
				pnl.NetPnL = new PnLItem { AssetID = parameters.Symbol.QuotingCurrency.Id, Value = profit + position.FullCommisison };
			}
			else
			{
				// Example with a rate of 1.25 and a profit of 100: a cross-reverse pair gives 125,
				// any other pair gives 80.
				double convertedProfit = position.IsCrossReverse ? profit * conversionRate : profit / conversionRate;
				pnl.GrossPnL = new PnLItem { AssetID = accountAssetId, Value = convertedProfit };
				pnl.NetPnL = new PnLItem { AssetID = accountAssetId, Value = convertedProfit + position.FullCommisison };
			}

			position.GrossPnl = pnl.GrossPnL;
			position.NetPnl = pnl.NetPnL;
			return pnl;
		}

		/// <summary>
		/// Lets the platform keep trade history locally.
		/// </summary>
		public override TradesHistoryMetadata GetTradesMetadata()
		{
			return new TradesHistoryMetadata { AllowLocalStorage = true };
		}

		/// <summary>
		/// Report type 0, with an account and a date range; GenerateReport dispatches on this Id.
		/// </summary>
		public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
		{
			return new List<MessageReportType>
			{
				new MessageReportType
				{
					Id = 0,
					Name = "Deals history",
					Parameters = new List<SettingItem>
					{
						new SettingItemAccount("Account", null),
						new SettingItemDateTime("From", default(DateTime)),
						new SettingItemDateTime("To", default(DateTime))
					}
				}
			};
		}

		/// <summary>
		/// Any other report type id returns null.
		/// </summary>
		public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
		{
			if (reportRequestParameters.ReportType.Id == 0)
				return this.GenerateTradesHistoryReport(reportRequestParameters);

			return null;
		}

		/// <summary>
		/// Loads deals week by week and writes one row per deal across 22 columns: 14 deal cells
		/// followed by 8 close-detail cells, or 8 empty cells when the deal closed nothing.
		/// </summary>
		private Report GenerateTradesHistoryReport(ReportRequestParameters reportRequestParameters)
		{
			var report = new Report();
			report.AddColumn("Deal Id", ComparingType.Long);
			report.AddColumn("Position Id", ComparingType.Long);
			report.AddColumn("Order Id", ComparingType.Long);
			report.AddColumn("Volume", ComparingType.Double);
			report.AddColumn("Filled volume", ComparingType.Double);
			report.AddColumn("Symbol", ComparingType.String);
			report.AddColumn("Creation date", ComparingType.DateTime);
			report.AddColumn("Execution date", ComparingType.DateTime);
			report.AddColumn("Last update date", ComparingType.DateTime);
			report.AddColumn("Execution price", ComparingType.Double);
			report.AddColumn("Side", ComparingType.String);
			report.AddColumn("Deal status", ComparingType.String);
			report.AddColumn("Margin rate", ComparingType.Double);
			report.AddColumn("Commission", ComparingType.Double);
			report.AddColumn("Close price", ComparingType.Double);
			report.AddColumn("Profit", ComparingType.Double);
			report.AddColumn("Swap", ComparingType.Double);
			report.AddColumn("Close commission", ComparingType.Double);
			report.AddColumn("Balance", ComparingType.Double);
			report.AddColumn("Quote to deposit conversion rate", ComparingType.Double);
			report.AddColumn("Closed volume", ComparingType.Double);
			report.AddColumn("Balance version", ComparingType.String);

			Account account = null;
			// long.MinValue marks a missing date. The report stays empty unless the account and
			// both dates are present.
			long fromTimeStamp = long.MinValue;
			long toTimeStamp = long.MinValue;

			var settingItem = reportRequestParameters.ReportType.Settings.GetItemByName("Account");
			if (settingItem != null)
				account = settingItem.Value as Account;

			settingItem = reportRequestParameters.ReportType.Settings.GetItemByName("From");
			if (settingItem != null)
				fromTimeStamp = new DateTimeOffset((DateTime)settingItem.Value).ToUnixTimeMilliseconds();

			settingItem = reportRequestParameters.ReportType.Settings.GetItemByName("To");
			if (settingItem != null)
				toTimeStamp = new DateTimeOffset((DateTime)settingItem.Value).ToUnixTimeMilliseconds();

			if (account == null || !long.TryParse(account.Id, out long accountId) || fromTimeStamp == long.MinValue || toTimeStamp == long.MinValue)
				return report;

			// 604_800_000 ms is seven days, the window size for each deals request.
			foreach (var range in SeparateToAllowedRanges(fromTimeStamp, toTimeStamp, 604_800_000L))
			{
				var dealsResponse = this.miriNexClient.GetDealsHistory(accountId, range.From, range.To, reportRequestParameters.CancellationToken, out TProtoOAErrorRes? dealsError);
				// A failed window ends the report with the rows collected so far.
				if (dealsResponse == null)
					return report;

				foreach (var deal in dealsResponse.Deals)
				{
					var row = new ReportRow();
					DateTime creationTime = DateTimeOffset.FromUnixTimeMilliseconds(deal.createTimestamp).DateTime;
					DateTime executionTime = DateTimeOffset.FromUnixTimeMilliseconds(deal.executionTimestamp).DateTime;
					DateTime lastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(deal.utcLastUpdateTimestamp).DateTime;
					string symbolId = deal.symbolId.ToString();
					string symbolName = symbolId;
					// A symbol that is not cached shows its numeric id instead of a name.
					if (long.TryParse(symbolId, out long parsedSymbolId) && this.symbolsCache.ContainsKey(parsedSymbolId))
						symbolName = this.symbolsCache[parsedSymbolId].MetaInfo.symbolName;

					string currencyId = account.AccountCurrency.Id;

					row.AddCell(deal.dealId, null);
					row.AddCell(deal.positionId, null);
					row.AddCell(deal.orderId, null);
					row.AddCell(Extensions.FromMonetary(deal.Volume), new VolumeFormattingDescription(Extensions.FromMonetary(deal.Volume), symbolId));
					row.AddCell(Extensions.FromMonetary(deal.filledVolume), new VolumeFormattingDescription(Extensions.FromMonetary(deal.filledVolume), symbolId));
					row.AddCell(symbolName, null);
					row.AddCell(creationTime, new DateTimeFormattingDescription(creationTime));
					row.AddCell(executionTime, new DateTimeFormattingDescription(executionTime));
					row.AddCell(lastUpdateTime, new DateTimeFormattingDescription(lastUpdateTime));
					row.AddCell(deal.executionPrice, new PriceFormattingDescription(deal.executionPrice, symbolId));
					row.AddCell(deal.tradeSide, null);
					row.AddCell(deal.dealStatus, null);
					row.AddCell(DoubleExtensions.FormatPriceWithMaxPrecision(deal.marginRate, null), null);
					row.AddCell(deal.Commission, new AssetFormattingDescription(currencyId, Extensions.FromMonetary(deal.Commission), true));

					if (deal.closePositionDetail != null)
					{
						var closeDetail = deal.closePositionDetail;
						row.AddCell(closeDetail.entryPrice, new PriceFormattingDescription(closeDetail.entryPrice, symbolId));
						row.AddCell(Extensions.FromMonetary(closeDetail.grossProfit), new AssetFormattingDescription(currencyId, Extensions.FromMonetary(closeDetail.grossProfit), true));
						row.AddCell(Extensions.FromMonetary(closeDetail.Swap), new AssetFormattingDescription(currencyId, Extensions.FromMonetary(closeDetail.Swap), true));
						row.AddCell(Extensions.FromMonetary(closeDetail.Commission), new AssetFormattingDescription(currencyId, Extensions.FromMonetary(closeDetail.Commission), true));
						row.AddCell(Extensions.FromMonetary(closeDetail.Balance), new AssetFormattingDescription(currencyId, Extensions.FromMonetary(closeDetail.Balance), true));
						row.AddCell(DoubleExtensions.FormatPriceWithMaxPrecision(closeDetail.quoteToDepositConversionRate, null), null);
						row.AddCell(Extensions.FromMonetary(closeDetail.closedVolume), new VolumeFormattingDescription(Extensions.FromMonetary(closeDetail.closedVolume), symbolId));
						row.AddCell(closeDetail.balanceVersion, null);
					}
					else
					{
						// Keeps every row at the full column count.
						for (int i = 0; i < 8; i++)
							row.AddCell(null, null);
					}

					report.Rows.Add(row);
				}
			}

			return report;
		}

		/// <summary>
		/// Aggregates the live state of one account from the shared dictionaries: its pending
		/// orders, one extra order for each cached SL or TP, the used margin of its positions, and
		/// the Net P/L of positions whose last computed P/L is in the deposit asset.
		/// </summary>
		private MessageAccount CreateMessageAccount(miriNexAccount acc)
		{
			var trader = acc.Trader;
			int openOrdersCount = 0;
			int openPositionsCount = 0;
			double margin = 0;

			foreach (var order in this.ordersCache.Values)
			{
				if (order.AccountId == trader.ctidTraderAccountId)
					openOrdersCount++;
			}

			double netPnl = 0;
			// Iterates a copied list, so changes to positionsCache while the loop runs do not
			// break the enumeration.
			foreach (var position in this.positionsCache.Values.ToList())
			{
				if (position.AccountId != trader.ctidTraderAccountId)
					continue;

				margin += Extensions.FromMonetary((long)position.MetaData.usedMargin);
				if (this.tpOrderCache.ContainsKey(position.MetaData.positionId))
					openOrdersCount++;
				if (this.slOrderCache.ContainsKey(position.MetaData.positionId))
					openOrdersCount++;
				if (position.NetPnl != null && position.NetPnl.AssetID == trader.depositAssetId.ToString())
					netPnl += position.NetPnl.Value;

				openPositionsCount++;
			}

			// The percentage uses the balance from the trader snapshot, while the reported Balance
			// comes from acc.Balance, which execution events update. Example: a Net P/L of 25 on a
			// balance of 1000 gives 2.5; a zero balance gives 0.
			double balance = Extensions.FromMonetary(trader.Balance);

			var message = new MessageAccount
			{
				AccountId = trader.ctidTraderAccountId.ToString(),
				Balance = acc.Balance,
				AssetId = trader.depositAssetId.ToString(),
				NettingType = Extensions.ToTerminalNettingType(trader.accountType),
				AccountName = trader.traderLogin.ToString()
			};

			message.AccountAdditionalInfo = new List<AdditionalInfoItem>
			{
				new AdditionalInfoItem
				{
					Id = "Margin",
					DataType = ComparingType.Double,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#10.General",
					NameKey = loc.key("Margin"),
					SortIndex = 20,
					Value = margin,
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Open orders",
					DataType = ComparingType.Int,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#30.Account activity",
					NameKey = loc.key("Open orders"),
					SortIndex = 30,
					Value = openOrdersCount,
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Open positions",
					DataType = ComparingType.Int,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#30.Account activity",
					NameKey = loc.key("Open positions"),
					SortIndex = 40,
					Value = openPositionsCount,
					Hidden = false
				},
				new AdditionalInfoItem
				{
					GroupInfo = "#30.Account activity",
					SortIndex = 42,
					NameKey = loc.key("Net P/L"),
					Id = "Net P/L",
					ToolTipKey = loc.key("The total unrealized profit/loss for all positions currently open in the Account"),
					Value = netPnl,
					DataType = ComparingType.Double,
					Hidden = false,
					FormatingType = AdditionalInfoItemFormatingType.AssetBalance
				},
				new AdditionalInfoItem
				{
					GroupInfo = "#30.Account activity",
					SortIndex = 44,
					NameKey = loc.key("Net P/L, %"),
					Id = "Net P/L,%",
					ToolTipKey = loc.key("Unrealised P/L shown as a percentage of the balance"),
					Value = balance != 0 ? Math.Round(netPnl / balance * 100, 2) : 0d,
					DataType = ComparingType.Double,
					Hidden = false,
					FormatingType = AdditionalInfoItemFormatingType.Percent
				},
				new AdditionalInfoItem
				{
					GroupInfo = "#30.Account activity",
					SortIndex = 2006,
					NameKey = loc.key("Realized Fee"),
					Id = "Realized Fee",
					ToolTipKey = loc.key("The total amount of realized fee paid over the lifetime of the Account"),
					Value = acc.RealizedFee,
					DataType = ComparingType.Double,
					Hidden = false,
					FormatingType = AdditionalInfoItemFormatingType.AssetBalance
				},
				new AdditionalInfoItem
				{
					GroupInfo = "#30.Account activity",
					SortIndex = 46,
					NameKey = loc.key("Realised P/L"),
					Id = "Realised P/L",
					ToolTipKey = loc.key("The total profit/loss realized over the lifetime of the Account"),
					Value = acc.RealizedPnL,
					DataType = ComparingType.Double,
					Hidden = false,
					FormatingType = AdditionalInfoItemFormatingType.AssetBalance
				},
				new AdditionalInfoItem
				{
					Id = "Account type",
					DataType = ComparingType.String,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Account type"),
					SortIndex = 410,
					Value = this.miriNexClient.isLive ? "Live" : "Demo",
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Broker",
					DataType = ComparingType.String,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Broker"),
					SortIndex = 420,
					Value = this.broker.DisplayBrokerName,
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Leverage",
					DataType = ComparingType.Int,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Leverage"),
					SortIndex = 430,
					Value = Extensions.FromMonetary(trader.leverageInCents),
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Swap free",
					DataType = ComparingType.String,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Swap free"),
					SortIndex = 440,
					Value = trader.swapFree,
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Trader account type",
					DataType = ComparingType.String,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Trader account type"),
					SortIndex = 620,
					Value = trader.accountType.ToString(),
					Hidden = false
				},
				new AdditionalInfoItem
				{
					Id = "Account registration date",
					DataType = ComparingType.DateTime,
					FormatingType = AdditionalInfoItemFormatingType.None,
					GroupInfo = "#80.Info",
					NameKey = loc.key("Account registration date"),
					SortIndex = 630,
					Value = DateTimeOffset.FromUnixTimeMilliseconds(trader.registrationTimestamp).DateTime,
					Hidden = false
				}
			};

			return message;
		}

		/// <summary>
		/// Volumes pass through FromMonetary, and the tick size gives one variable tick for the
		/// whole price range. Lot size is fixed at 1, so NotionalValueStep equals LotStep.
		/// </summary>
		private MessageSymbol CreateMessageSymbol(miriNexSymbol miriNexSymbol)
		{
			var message = new MessageSymbol(miriNexSymbol.MetaInfo.symbolId.ToString())
			{
				Name = miriNexSymbol.MetaInfo.symbolName,
				ExchangeId = this.broker.Id.ToString(),
				Description = miriNexSymbol.MetaInfo.Description,
				ProductAssetId = miriNexSymbol.MetaInfo.baseAssetId.ToString(),
				QuotingCurrencyAssetID = miriNexSymbol.MetaInfo.quoteAssetId.ToString(),
				MinLot = Extensions.FromMonetary(miriNexSymbol.TradingInfo.minVolume),
				MaxLot = Extensions.FromMonetary(miriNexSymbol.TradingInfo.maxVolume),
				LotStep = Extensions.FromMonetary(miriNexSymbol.TradingInfo.stepVolume),
				DeltaCalculationType = DeltaCalculationType.TickDirection,
				VolumeType = SymbolVolumeType.Volume,
				LotSize = 1d,
				AllowCalculateRealtimeTicks = true,
				AllowCalculateRealtimeVolume = false,
				AllowCalculateRealtimeTrades = false,
				VariableTickList = new List<VariableTick> { new VariableTick(miriNexSymbol.TickSize, 1d, null) },
				SymbolAdditionalInfo = new List<AdditionalInfoItem>
				{
					new AdditionalInfoItem
					{
						Id = "Three days Swaps",
						DataType = ComparingType.String,
						GroupInfo = "#20.Trading info",
						NameKey = loc.key("Three days Swaps"),
						ToolTipKey = loc.key("Three days Swaps"),
						Hidden = false,
						SortIndex = 100,
						Value = miriNexSymbol.TradingInfo.swapRollover3Days.ToString()
					},
					new AdditionalInfoItem
					{
						Id = "Swap long",
						DataType = ComparingType.Double,
						GroupInfo = "#20.Trading info",
						NameKey = loc.key("Swap long"),
						ToolTipKey = loc.key("Swap long"),
						Hidden = false,
						SortIndex = 110,
						Value = miriNexSymbol.TradingInfo.swapLong
					},
					new AdditionalInfoItem
					{
						Id = "Swap short",
						DataType = ComparingType.Double,
						GroupInfo = "#20.Trading info",
						NameKey = loc.key("Swap short"),
						ToolTipKey = loc.key("Swap short"),
						Hidden = false,
						SortIndex = 120,
						Value = miriNexSymbol.TradingInfo.swapShort
					},
					new AdditionalInfoItem
					{
						Id = "Trading is enabled",
						DataType = ComparingType.String,
						GroupInfo = "#20.Trading info",
						NameKey = loc.key("Trading is enabled"),
						ToolTipKey = loc.key("Trading is enabled"),
						Hidden = false,
						SortIndex = 130,
						Value = miriNexSymbol.MetaInfo.Enabled.ToString()
					}
				}
			};

			// A symbol whose category has no allowed asset class keeps the default group and
			// SymbolType, and so never gets the forex session.
			if (this.symbolsCategoriesCache.ContainsKey(miriNexSymbol.MetaInfo.symbolCategoryId))
			{
				long groupId = this.symbolsCategoriesCache[miriNexSymbol.MetaInfo.symbolCategoryId].Id;
				message.GroupId = groupId.ToString();
				message.SymbolType = this.broker.GetSymbolTypeByCategotyID(groupId);
			}

			message.NotionalValueStep = message.LotStep * message.LotSize;

			if (message.SymbolType == SymbolType.Forex)
				message.SessionsContainerId = FOREX_SESSION_ID;

			return message;
		}

		/// <summary>
		/// The sort index is the broker Id plus 10.
		/// </summary>
		private static MessageExchange CreateMessageExchange(Broker broker)
		{
			return new MessageExchange
			{
				Id = broker.Id.ToString(),
				ExchangeName = broker.DisplayBrokerName,
				SortIndex = broker.Id + 10
			};
		}

		/// <summary>
		/// The order's symbol must be in symbolsCache, otherwise the indexer throws. Absolute SL/TP
		/// values take priority over relative ones.
		/// </summary>
		private MessageOpenOrder CreateOpenOrderMessage(miriNexOrder order)
		{
			var protoOrder = order.MetaData;
			var symbol = this.symbolsCache[protoOrder.tradeData.symbolId];
			var tradeData = protoOrder.tradeData;

			var message = new MessageOpenOrder(protoOrder.tradeData.symbolId.ToString())
			{
				AccountId = order.AccountId.ToString(),
				LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(order.MetaData.utcLastUpdateTimestamp).UtcDateTime,
				OrderId = protoOrder.orderId.ToString(),
				Side = Extensions.ToTerminalSide(protoOrder.tradeData.tradeSide),
				TotalQuantity = Extensions.FromMonetary(protoOrder.tradeData.Volume),
				OrderTypeId = Extensions.ToTerminalOrderType(protoOrder.orderType),
				Price = protoOrder.ShouldSerializelimitPrice() ? protoOrder.limitPrice : 0d,
				TriggerPrice = protoOrder.ShouldSerializestopPrice() ? protoOrder.stopPrice : 0d,
				TimeInForce = Extensions.ToTerminalTIF(order.MetaData.timeInForce),
				Status = OrderStatus.Opened,
				Comment = tradeData?.Comment
			};

			if (protoOrder.ShouldSerializeexpirationTimestamp())
				message.ExpirationTime = DateTimeOffset.FromUnixTimeMilliseconds(protoOrder.expirationTimestamp).UtcDateTime;

			// A relative distance is divided by 10^5 and by the tick size, then rounded up to
			// whole ticks. Example: 2000 with a tick size of 0.0001 gives 0.02, or 200 ticks; the
			// request builders reverse this.
			if (protoOrder.ShouldSerializestopLoss())
				message.StopLoss = SlTpHolder.CreateSL(protoOrder.stopLoss, PriceMeasurement.Absolute, false, double.NaN, double.NaN);
			else if (protoOrder.ShouldSerializerelativeStopLoss())
				message.StopLoss = SlTpHolder.CreateSL(Math.Ceiling(protoOrder.relativeStopLoss / Math.Pow(10, 5) / symbol.TickSize), PriceMeasurement.Offset, order.MetaData.trailingStopLoss, double.NaN, double.NaN);

			if (protoOrder.ShouldSerializetakeProfit())
				message.TakeProfit = SlTpHolder.CreateTP(protoOrder.takeProfit, PriceMeasurement.Absolute, double.NaN, double.NaN);
			else if (protoOrder.ShouldSerializerelativeTakeProfit())
				message.TakeProfit = SlTpHolder.CreateTP(Math.Ceiling(protoOrder.relativeTakeProfit / Math.Pow(10, 5) / symbol.TickSize), PriceMeasurement.Offset, double.NaN, double.NaN);

			return message;
		}

		/// <summary>
		/// Shows a position's SL or TP as an order on the opposite side for the full position
		/// volume, with GTC time in force. The id is the position id plus "_SL" or "_TP", such as
		/// "123_SL". The SL is a Stop or "Tr.stop" with a trigger price, and the TP is a Limit with
		/// a price.
		/// </summary>
		private static MessageOpenOrder CreateSlTpOrderMessage(miriNexPosition position, OrderBehavior orderType, bool isTrailing = false)
		{
			var protoPosition = position.MetaData;

			var message = new MessageOpenOrder(protoPosition.tradeData.symbolId.ToString())
			{
				PositionId = protoPosition.positionId.ToString(),
				AccountId = position.AccountId.ToString(),
				LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(position.MetaData.utcLastUpdateTimestamp).UtcDateTime,
				Side = protoPosition.tradeData.tradeSide == ProtoOATradeSide.Buy ? Side.Sell : Side.Buy,
				Status = OrderStatus.Opened,
				OrderTypeId = orderType == OrderBehavior.StopLoss ? (isTrailing ? "Tr.stop" : "Stop") : "Limit",
				TotalQuantity = Extensions.FromMonetary(protoPosition.tradeData.Volume),
				OrderId = $"{protoPosition.positionId}_{(orderType == OrderBehavior.StopLoss ? "SL" : "TP")}",
				TimeInForce = TimeInForce.GTC
			};

			switch (orderType)
			{
				case OrderBehavior.StopLoss:
					message.TriggerPrice = protoPosition.stopLoss;
					break;
				case OrderBehavior.TakeProfit:
					message.Price = protoPosition.takeProfit;
					break;
			}

			return message;
		}

		/// <summary>
		/// Open price, open time and side come from the position's trade data, and the quantity
		/// passes through FromMonetary.
		/// </summary>
		private static MessageOpenPosition CreateOpenPositionMessage(miriNexPosition position)
		{
			var protoPosition = position.MetaData;
			return new MessageOpenPosition(protoPosition.tradeData.symbolId.ToString())
			{
				Side = protoPosition.tradeData.tradeSide == ProtoOATradeSide.Buy ? Side.Buy : Side.Sell,
				Quantity = Extensions.FromMonetary(protoPosition.tradeData.Volume),
				AccountId = position.AccountId.ToString(),
				OpenTime = DateTimeOffset.FromUnixTimeMilliseconds(protoPosition.tradeData.openTimestamp).UtcDateTime,
				PositionId = protoPosition.positionId.ToString(),
				OpenPrice = protoPosition.Price
			};
		}

		private static MessageCloseOrder CreateCloseOrderMessage(miriNexOrder miriNexOrder)
		{
			return new MessageCloseOrder { OrderId = miriNexOrder.MetaData.orderId.ToString() };
		}

		private static MessageClosePosition CreateClosePositionMessage(miriNexPosition miriNexPosition)
		{
			return new MessageClosePosition { PositionId = miriNexPosition.MetaData.positionId.ToString() };
		}

		/// <summary>
		/// Fee and gross and net P/L are non-zero only for deals that close a position, where net
		/// P/L is commission plus swap plus gross profit. Each call creates a new random TradeId,
		/// and the asset id stays empty for an unknown account.
		/// </summary>
		private MessageTrade CreateTradeMessage(long accountId, ProtoOADeal deal, ProtoOAOrderType orderType, ProtoOATradeData tradeData = null)
		{
			string assetId = string.Empty;
			if (this.accountsCache.ContainsKey(accountId))
				assetId = this.accountsCache[accountId].Trader.depositAssetId.ToString();

			double grossPnl = 0;
			double netPnl = 0;
			double fee = 0;
			double quantity = Extensions.FromMonetary(deal.filledVolume);

			if (deal.closePositionDetail != null)
			{
				fee = Extensions.FromMonetary(deal.closePositionDetail.Commission);
				grossPnl = Extensions.FromMonetary(deal.closePositionDetail.grossProfit);
				netPnl = fee + Extensions.FromMonetary(deal.closePositionDetail.Swap) + grossPnl;
			}

			return new MessageTrade
			{
				AccountId = accountId.ToString(),
				DateTime = DateTimeOffset.FromUnixTimeMilliseconds(deal.executionTimestamp).UtcDateTime,
				Price = deal.executionPrice,
				PositionId = deal.positionId.ToString(),
				OrderId = deal.orderId.ToString(),
				Quantity = quantity,
				OrderTypeId = Extensions.ToTerminalOrderType(orderType),
				Side = deal.tradeSide == ProtoOATradeSide.Buy ? Side.Buy : Side.Sell,
				SymbolId = deal.symbolId.ToString(),
				TradeId = Guid.NewGuid().ToString(),
				Fee = new PnLItem { AssetID = assetId, Value = fee },
				GrossPnl = new PnLItem { AssetID = assetId, Value = grossPnl },
				NetPnl = new PnLItem { AssetID = assetId, Value = netPnl },
				Comment = tradeData?.Comment
			};
		}

		private static MessageOrderHistory CreateOrderHistoryMessage(MessageOpenOrder message)
		{
			return new MessageOrderHistory(message);
		}

		private static MessageAsset CreateAssetMessage(ProtoOAAsset asset)
		{
			return new MessageAsset
			{
				Id = asset.assetId.ToString(),
				Name = asset.displayName,
				MinimumChange = Math.Pow(10, -2)
			};
		}

		/// <summary>
		/// Returns null when the account or symbol id does not parse or the symbol is not cached.
		/// Prices are set according to the order type, and SL/TP are sent either as absolute prices
		/// or as relative distances converted from ticks.
		/// </summary>
		private ProtoOANewOrderReq CreateNewOrderRequestBuilder(OrderRequestParameters parameters)
		{
			if (!long.TryParse(parameters.Account.Id, out long accountId))
				return null;

			if (!long.TryParse(parameters.Symbol.Id, out long symbolId))
				return null;

			if (!this.symbolsCache.ContainsKey(symbolId))
				return null;

			// A visible "Comment" additional parameter overrides the request comment.
			string comment = parameters.AdditionalParameters.TryGetVisibleValue<string>("Comment", out var additionalComment) ? additionalComment : parameters.Comment;

			var request = new ProtoOANewOrderReq
			{
				ctidTraderAccountId = accountId,
				symbolId = symbolId,
				orderType = ConvertOrderType(parameters.OrderTypeId),
				tradeSide = Extensions.ToProto(parameters.Side),
				Volume = Extensions.ToMonetary(parameters.Quantity),
				timeInForce = Extensions.ToProto(parameters.TimeInForce)
			};

			if (!string.IsNullOrEmpty(comment))
				request.Comment = comment;

			// Expiration is sent only for GTD orders that have a set time, converted with the
			// local offset unless the time is UTC.
			if (parameters.TimeInForce == TimeInForce.GTD && parameters.ExpirationTime != default(DateTime))
				request.expirationTimestamp = new DateTimeOffset(parameters.ExpirationTime).ToUnixTimeMilliseconds();

			switch (parameters.OrderTypeId)
			{
				case "Limit":
					request.limitPrice = parameters.Price;
					break;
				case "Stop":
					request.stopPrice = parameters.TriggerPrice;
					break;
				case "StopLimit":
					request.stopPrice = parameters.TriggerPrice;
					request.limitPrice = parameters.Price;
					break;
			}

			var symbol = this.symbolsCache[symbolId];

			if (parameters.StopLoss != null)
			{
				// A tick offset is turned into the server's relative distance: ticks times tick
				// size times 10^5, truncated to int. Example: 200 ticks at 0.0001 give 2000.
				if (parameters.StopLoss.PriceMeasurement == PriceMeasurement.Absolute)
					request.stopLoss = parameters.StopLoss.Price;
				else
					request.relativeStopLoss = (int)(parameters.StopLoss.Price * symbol.TickSize * Math.Pow(10, 5));
			}

			if (parameters.TakeProfit != null)
			{
				if (parameters.TakeProfit.PriceMeasurement == PriceMeasurement.Absolute)
					request.takeProfit = parameters.TakeProfit.Price;
				else
					request.relativeTakeProfit = (int)(parameters.TakeProfit.Price * symbol.TickSize * Math.Pow(10, 5));
			}

			// A market order becomes MarketRange when useMarketRange is true and marketRange is
			// present. The slippage in points is that setting's value, and the base price is the
			// cached ask for buys or the cached bid for sells, or NaN when no quote is cached.
			if (parameters.OrderTypeId == "Market")
			{
				var settingItem = parameters.AdditionalParameters.GetItemByName("useMarketRange");
				// The bool cast throws if the setting's value is not a bool.
				if (settingItem != null && (bool)settingItem.Value)
				{
					settingItem = parameters.AdditionalParameters.GetItemByName("marketRange");
					if (settingItem != null)
					{
						double basePrice = double.NaN;
						if (parameters.Side == Side.Buy && this.asksBySymbolCache.TryGetValue(symbolId, out double ask) && !double.IsNaN(ask))
							basePrice = ask;
						if (parameters.Side == Side.Sell && this.bidsBySymbolCache.TryGetValue(symbolId, out double bid) && !double.IsNaN(bid))
							basePrice = bid;

						request.orderType = ProtoOAOrderType.MarketRange;
						request.slippageInPoints = (int)settingItem.Value;
						request.baseSlippagePrice = basePrice;
					}
				}
			}

			return request;
		}

		/// <summary>
		/// Unlike the new-order builder, this one tests for Offset, so any other measurement is
		/// sent as an absolute price. The symbol must be cached or the indexer throws, and the
		/// expiration is sent whenever it is set, whatever the time in force.
		/// </summary>
		private ProtoOAAmendOrderReq CreateModifyOrderRequestBuilder(ModifyOrderRequestParameters parameters)
		{
			if (!long.TryParse(parameters.Account.Id, out long accountId))
				return null;

			if (!long.TryParse(parameters.OrderId, out long orderId))
				return null;

			if (!long.TryParse(parameters.Symbol.Id, out long symbolId))
				return null;

			var request = new ProtoOAAmendOrderReq
			{
				ctidTraderAccountId = accountId,
				Volume = Extensions.ToMonetary(parameters.Quantity),
				orderId = orderId
			};

			if (parameters.ExpirationTime != default(DateTime))
				request.expirationTimestamp = new DateTimeOffset(parameters.ExpirationTime).ToUnixTimeMilliseconds();

			switch (parameters.OrderTypeId)
			{
				case "Limit":
					request.limitPrice = parameters.Price;
					break;
				case "Stop":
					request.stopPrice = parameters.TriggerPrice;
					break;
				case "StopLimit":
					request.stopPrice = parameters.TriggerPrice;
					request.limitPrice = parameters.Price;
					break;
			}

			var symbol = this.symbolsCache[symbolId];

			if (parameters.StopLoss != null)
			{
				if (parameters.StopLoss.PriceMeasurement == PriceMeasurement.Offset)
					request.relativeStopLoss = (int)(parameters.StopLoss.Price * symbol.TickSize * Math.Pow(10, 5));
				else
					request.stopLoss = parameters.StopLoss.Price;
			}

			if (parameters.TakeProfit != null)
			{
				if (parameters.TakeProfit.PriceMeasurement == PriceMeasurement.Offset)
					request.relativeTakeProfit = (int)(parameters.TakeProfit.Price * symbol.TickSize * Math.Pow(10, 5));
				else
					request.takeProfit = parameters.TakeProfit.Price;
			}

			return request;
		}

		/// <summary>
		/// Accepts only the four type ids the platform sends for new orders. Anything else throws
		/// ArgumentException, which PlaceOrder does not catch.
		/// </summary>
		private static ProtoOAOrderType ConvertOrderType(string orderTypeId)
		{
			switch (orderTypeId)
			{
				case "Market":
					return ProtoOAOrderType.Market;
				case "Limit":
					return ProtoOAOrderType.Limit;
				case "Stop":
					return ProtoOAOrderType.Stop;
				case "StopLimit":
					return ProtoOAOrderType.StopLimit;
				default:
					throw new ArgumentException("Unsupported order type id - " + orderTypeId);
			}
		}

		/// <summary>
		/// An exact, case-sensitive match on the server's broker name. Known names get a dedicated
		/// Broker subclass, and any other name gets a generic Broker that carries it.
		/// </summary>
		private static Broker GetBrokerFromAccount(ProtoOATrader protoOATrader)
		{
			switch (protoOATrader.brokerName)
			{
				case "Teldalio":
					return new TeldalioBroker();
				case "FxPro":
					return new FxProBroker();
				case "pepperstone":
					return new PeperstoneBroker();
				case "IC Markets":
					return new MarketICBroker();
				case "roboforex":
					return new RoboForexBroker();
				case "tradeviewmarkets":
					return new TradeviewMarketsBroker();
				case "fondex":
					return new FondexBroker();
				case "octafx":
					return new OctaFxBroker();
				case "kimuratrading":
					return new KimuraTradingBroker();
				case "axiory":
					return new AxioryBroker();
				case "TopFX":
					return new TopFXBroker();
				case "purpletrading":
					return new PurpleTradingBroker();
				case "Traders Way":
					return new TradersWayBroker();
				case "scm":
					return new ScandinavianMarketsBroker();
				default:
					return new Broker(protoOATrader.brokerName);
			}
		}

		/// <summary>
		/// A zero side in a spot event means that side is absent; it is filled from the last cached
		/// value, or left NaN when there is none. Events for uncached symbols update no cache.
		/// Sizes are NaN, and the time is the platform's current time, not a server time.
		/// </summary>
		private Quote CreateMessageQuote(ProtoOASpotEvent e)
		{
			double bid = double.NaN;
			double ask = double.NaN;

			if (this.symbolsCache.ContainsKey(e.symbolId))
			{
				if (e.Bid > 0ul)
				{
					bid = this.symbolsCache[e.symbolId].FormatSpotPrice(e.Bid);
					this.bidsBySymbolCache[e.symbolId] = bid;
				}

				if (e.Ask > 0ul)
				{
					ask = this.symbolsCache[e.symbolId].FormatSpotPrice(e.Ask);
					this.asksBySymbolCache[e.symbolId] = ask;
				}
			}

			if (double.IsNaN(bid) && this.bidsBySymbolCache.TryGetValue(e.symbolId, out double cachedBid))
				bid = cachedBid;

			if (double.IsNaN(ask) && this.asksBySymbolCache.TryGetValue(e.symbolId, out double cachedAsk))
				ask = cachedAsk;

			return new Quote(e.symbolId.ToString(), bid, double.NaN, ask, double.NaN, Core.Instance.TimeUtils.DateTimeUtcNow);
		}

		/// <summary>
		/// Uses the ask when present, otherwise the bid. A quote with neither, or one for an
		/// uncached symbol, returns null and is dropped.
		/// </summary>
		private Level2Quote CreateMessageAddLevel2(ProtoOADepthQuote depthItem, long symbolId)
		{
			if (!this.symbolsCache.TryGetValue(symbolId, out var symbol))
				return null;

			QuotePriceType priceType;
			double price;

			if (depthItem.ShouldSerializeAsk())
			{
				price = symbol.FormatSpotPrice(depthItem.Ask);
				priceType = QuotePriceType.Ask;
			}
			else if (depthItem.ShouldSerializeBid())
			{
				price = symbol.FormatSpotPrice(depthItem.Bid);
				priceType = QuotePriceType.Bid;
			}
			else
			{
				return null;
			}

			return new Level2Quote(priceType, symbolId.ToString(), depthItem.Id.ToString(), price, depthItem.Size, Core.Instance.TimeUtils.DateTimeUtcNow);
		}

		/// <summary>
		/// Reuses the cached quote for that id and marks it Closed; unknown ids return null.
		/// </summary>
		private Level2Quote CreateMessageRemoveLevel2(ulong depthItemId)
		{
			if (!this.level2Cache.TryGetValue(depthItemId.ToString(), out var quote))
				return null;

			quote.Closed = true;
			return quote;
		}

		/// <summary>
		/// The timestamp is minutes since 1970, converted to seconds. Open, high and close are
		/// deltas from the low; for example, a low of 110000 and a deltaHigh of 50 give a high
		/// formatted from 110050. The tick count is the bar's volume, and Volume is NaN.
		/// </summary>
		private static IHistoryItem CreateBarMessage(ProtoOATrendbar protoOATrendbar, miriNexSymbol symbol)
		{
			var bar = new HistoryItemBar();
			bar.TicksLeft = DateTimeOffset.FromUnixTimeSeconds((int)(protoOATrendbar.utcTimestampInMinutes * 60u)).Ticks;
			bar.Low = symbol.FormatSpotPrice(protoOATrendbar.Low);
			bar.Close = symbol.FormatSpotPrice(protoOATrendbar.Low + (long)protoOATrendbar.deltaClose);
			bar.High = symbol.FormatSpotPrice(protoOATrendbar.Low + (long)protoOATrendbar.deltaHigh);
			bar.Open = symbol.FormatSpotPrice(protoOATrendbar.Low + (long)protoOATrendbar.deltaOpen);
			bar.Volume = double.NaN;
			bar.Ticks = protoOATrendbar.Volume;
			return bar;
		}

		private static IList<miriNexTimeRange> SeparateToAllowedRanges(long fromTimeStamp, long toTimeStamp, Period period)
		{
			long maxTimeRange = GetMaxTimeRange(period);
			return SeparateToAllowedRanges(fromTimeStamp, toTimeStamp, maxTimeRange);
		}

		/// <summary>
		/// Splits [from, to] into consecutive windows of timeConstant plus a shorter tail. Example:
		/// 0 to 17 with 7 gives [0,7], [7,14] and [14,17]. An empty or reversed range, or a
		/// long.MinValue constant, yields no windows.
		/// </summary>
		private static IList<miriNexTimeRange> SeparateToAllowedRanges(long fromTimeStamp, long toTimeStamp, long timeConstant)
		{
			long totalRange = toTimeStamp - fromTimeStamp;
			var result = new List<miriNexTimeRange>();

			if (timeConstant != long.MinValue)
			{
				int rangesCount = (int)(totalRange / timeConstant);
				long currentFrom = fromTimeStamp;
				for (int i = 0; i < rangesCount; i++)
				{
					result.Add(new miriNexTimeRange(currentFrom, currentFrom + timeConstant));
					currentFrom += timeConstant;
				}

				if (toTimeStamp - currentFrom > 0)
					result.Add(new miriNexTimeRange(currentFrom, toTimeStamp));
			}

			return result;
		}

		/// <summary>
		/// Largest window per period, in milliseconds: 7 days for ticks, 35 days up to MIN5, 245
		/// days from MIN10 to HOUR1, 366 days from HOUR4 to DAY1, and 1830 days for weeks and
		/// months. It relies on the ordering of Period values, and periods outside these bands
		/// return long.MinValue.
		/// </summary>
		private static long GetMaxTimeRange(Period period)
		{
			if (period == Period.TICK1)
				return 604_800_000L;

			if (period >= Period.MIN1 && period <= Period.MIN5)
				return 3_024_000_000L;

			if (period >= Period.MIN10 && period <= Period.HOUR1)
				return 21_168_000_000L;

			if (period >= Period.HOUR4 && period <= Period.DAY1)
				return 31_622_400_000L;

			if (period >= Period.WEEK1 && period <= Period.MONTH1)
				return 158_112_000_000L;

			return long.MinValue;
		}

		private static ConnectionInfo CreateConnectionInfo(string connectionName, string logoFileName, List<ConnectionInfoLink> links = null)
		{
			return CreateDefaultConnectionInfo(typeof(miriNexV20Vendor).Assembly, connectionName, VENDOR_NAME, logoFileName, connectionName, true, ConnectionState.Disconnected, null, links);
		}

		/// <summary>
		/// Polls every 500 ms until cancelled. At most once a second it pushes a fresh message for
		/// every account, and each pass lets the day bar creator refresh. Cancellation during the
		/// delay throws out of Wait and ends the task.
		/// </summary>
		private void RecalculateAll(CancellationToken token)
		{
			while (!token.IsCancellationRequested)
			{
				// 10,000,000 ticks is one second.
				if (this.lastAccountUpdatedTime.Ticks + 10_000_000 < Core.Instance.TimeUtils.DateTimeUtcNow.Ticks)
				{
					foreach (var account in this.accountsCache)
					{
						this.PushMessage(this.CreateMessageAccount(account.Value));
					}
					this.lastAccountUpdatedTime = Core.Instance.TimeUtils.DateTimeUtcNow;
				}
				this.dayBarMessageCreator?.CheckIfNeedUpdate();
				Task.Delay(500, token).Wait(token);
			}
		}

		/// <summary>
		/// Every spot updates the bid and ask caches, including conversion-only symbols, but quotes
		/// and day bars are pushed only for terminal subscriptions.
		/// </summary>
		private void MiriNexClient_OnSpot(ProtoOASpotEvent e)
		{
			var quote = this.CreateMessageQuote(e);
			if (this.terminalQuoteSubscribedSymbolsCache.ContainsKey(e.symbolId))
			{
				var dayBar = this.dayBarMessageCreator.ProcessQuote(quote);
				if (dayBar != null)
				{
					this.PushMessage(dayBar);
				}
				this.PushMessage(quote);
			}
		}

		/// <summary>
		/// New depth items are cached by id and pushed. Deleted ids push the cached quote marked
		/// Closed and then remove it from the cache.
		/// </summary>
		private void MiriNexClient_OnDepth(ProtoOADepthEvent e)
		{
			if (e.newQuotes != null)
			{
				foreach (var depth in e.newQuotes)
				{
					var message = this.CreateMessageAddLevel2(depth, (long)e.symbolId);
					if (message != null)
					{
						this.level2Cache[message.Id] = message;
						this.PushMessage(message);
					}
				}
			}

			if (e.deletedQuotes != null)
			{
				foreach (var item in e.deletedQuotes)
				{
					var message = this.CreateMessageRemoveLevel2(item);
					if (message != null)
					{
						this.level2Cache.Remove(item.ToString());
						this.PushMessage(message);
					}
				}
			}
		}

		/// <summary>
		/// Turns one execution event into platform messages collected in a queue and updates the
		/// order, position and SL/TP caches. It then adds an account message and pushes everything
		/// in order. StopLossTakeProfit orders stand for a position's protection levels and are
		/// handled through the synthetic SL/TP orders; other orders map to pending orders and
		/// positions.
		/// </summary>
		private void MiriNexClient_OnExecution(ProtoOAExecutionEvent eventArg)
		{
			var messages = new Queue<Message>();

			switch (eventArg.executionType)
			{
				case ProtoOAExecutionType.OrderAccepted:
				case ProtoOAExecutionType.OrderReplaced:
					// Each protection level is compared with its cached synthetic order. A present
					// level is pushed as opened, with a history entry only when it is new or its
					// price moved, and a level that disappeared is closed as cancelled.
					if (eventArg.Order.orderType == ProtoOAOrderType.StopLossTakeProfit)
					{
						if (eventArg.Position.HasTakeProfit())
						{
							var message = miriNexV20Vendor.CreateSlTpOrderMessage(new miriNexPosition { MetaData = eventArg.Position, AccountId = eventArg.ctidTraderAccountId }, OrderBehavior.TakeProfit);
							message.Status = OrderStatus.Opened;
							messages.Enqueue(message);
							if (!this.tpOrderCache.ContainsKey(eventArg.Position.positionId) || this.tpOrderCache[eventArg.Position.positionId].Price != message.Price)
							{
								messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							}
							this.tpOrderCache[eventArg.Position.positionId] = message;
						}
						else if (this.tpOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.tpOrderCache[eventArg.Position.positionId];
							message.Status = OrderStatus.Cancelled;
							messages.Enqueue(new MessageCloseOrder { OrderId = message.OrderId });
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							this.tpOrderCache.Remove(eventArg.Position.positionId);
						}

						if (eventArg.Position.HasStopLoss())
						{
							var message = miriNexV20Vendor.CreateSlTpOrderMessage(new miriNexPosition { MetaData = eventArg.Position, AccountId = eventArg.ctidTraderAccountId }, OrderBehavior.StopLoss, eventArg.Order.trailingStopLoss);
							message.Status = OrderStatus.Opened;
							messages.Enqueue(message);
							if (!this.slOrderCache.ContainsKey(eventArg.Position.positionId) || this.slOrderCache[eventArg.Position.positionId].TriggerPrice != message.TriggerPrice)
							{
								messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							}
							this.slOrderCache[eventArg.Position.positionId] = message;
						}
						else if (this.slOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.slOrderCache[eventArg.Position.positionId];
							message.Status = OrderStatus.Cancelled;
							messages.Enqueue(new MessageCloseOrder { OrderId = message.OrderId });
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							this.slOrderCache.Remove(eventArg.Position.positionId);
						}
					}
					else
					{
						// An accepted or replaced order is stored, and a market order shows its
						// execution price.
						var order = new miriNexOrder {AccountId = eventArg.ctidTraderAccountId, MetaData = eventArg.Order};
						var message = this.CreateOpenOrderMessage(order);
						message.Status = OrderStatus.Opened;
						if (message.OrderTypeId == "Market")
						{
							message.Price = eventArg.Order.executionPrice;
						}
						messages.Enqueue(message);
						messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
						this.ordersCache[eventArg.Order.orderId] = order;
					}
					break;
				case ProtoOAExecutionType.OrderFilled:
					if (eventArg.Deal != null)
					{
						var orderType = eventArg.Order.orderType;
						if (orderType == ProtoOAOrderType.StopLossTakeProfit)
						{
							// The trade is labelled Stop when the fill price equals the stop-loss,
							// otherwise Limit.
							orderType = eventArg.Order.executionPrice == eventArg.Order.stopLoss ? ProtoOAOrderType.Stop : ProtoOAOrderType.Limit;
						}
						messages.Enqueue(this.CreateTradeMessage(eventArg.ctidTraderAccountId, eventArg.Deal, orderType, eventArg.Order.tradeData));
					}

					if (eventArg.Order.orderType == ProtoOAOrderType.StopLossTakeProfit)
					{
						// The fill closer to the stop price counts as a stop-loss. Example: a fill
						// at 1.1000 with a stop at 1.0998 and a limit at 1.1050 differs by 0.0002
						// and 0.0050, so the SL is filled and the TP cancelled.
						var behavior = Math.Abs(eventArg.Order.executionPrice  - eventArg.Order.stopPrice ) < Math.Abs(eventArg.Order.executionPrice  - eventArg.Order.limitPrice) ?
							OrderBehavior.StopLoss : OrderBehavior.TakeProfit;
						if (this.slOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.slOrderCache[eventArg.Position.positionId];
							message.Status = behavior == OrderBehavior.StopLoss ? OrderStatus.Filled : OrderStatus.Cancelled;
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							messages.Enqueue(new MessageCloseOrder { OrderId = message.OrderId });
							this.slOrderCache.Remove(eventArg.Position.positionId);
						}
						if (this.tpOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.tpOrderCache[eventArg.Position.positionId];
							message.Status = behavior == OrderBehavior.TakeProfit ? OrderStatus.Filled : OrderStatus.Cancelled;
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							messages.Enqueue(new MessageCloseOrder { OrderId = message.OrderId });
							this.tpOrderCache.Remove(eventArg.Position.positionId);
						}
						// A triggered protection level closes the position; the remove processor
						// takes it out of positionsCache later.
						if (this.positionsCache.ContainsKey(eventArg.Position.positionId))
						{
							var position = this.positionsCache[eventArg.Position.positionId];
							messages.Enqueue(miriNexV20Vendor.CreateClosePositionMessage(position));
							this.removePositionProcessor?.Push(position);
						}
					}
					else
					{
						messages.Enqueue(miriNexV20Vendor.CreateCloseOrderMessage(new miriNexOrder {MetaData = eventArg.Order, AccountId = eventArg.ctidTraderAccountId}));
						// The order must be in ordersCache, otherwise the indexer throws.
						var message = this.CreateOpenOrderMessage(this.ordersCache[eventArg.Order.orderId]);
						message.Status = OrderStatus.Filled;
						if (message.OrderTypeId == "Market")
						{
							message.Price = eventArg.Order.executionPrice;
						}
						message.FilledQuantity = eventArg.Order.executedVolume.FromMonetary();
						messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
						this.ordersCache.Remove(eventArg.Order.orderId);
						// Zero remaining volume means the fill closed the position. Otherwise the
						// position is stored or replaced and queued for conversion lookup.
						if (eventArg.Position.tradeData.Volume == 0)
						{
							if (this.positionsCache.ContainsKey(eventArg.Position.positionId))
							{
								var position = this.positionsCache[eventArg.Position.positionId];
								messages.Enqueue(miriNexV20Vendor.CreateClosePositionMessage(position));
								this.removePositionProcessor?.Push(position);
							}
						}
						else
						{
							var position = new miriNexPosition {AccountId = eventArg.ctidTraderAccountId, MetaData = eventArg.Position};
							messages.Enqueue(miriNexV20Vendor.CreateOpenPositionMessage(position));
							this.positionsCache[position.MetaData.positionId] = position;
							this.addPositionProcessor?.Push(position);
						}
					}
					break;
				case ProtoOAExecutionType.OrderCancelled:
				case ProtoOAExecutionType.OrderExpired:
					// Cancelling protection closes both cached synthetic orders of the position.
					if (eventArg.Order.orderType == ProtoOAOrderType.StopLossTakeProfit)
					{
						if (this.slOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.slOrderCache[eventArg.Position.positionId];
							message.Status = OrderStatus.Cancelled;
							messages.Enqueue(new MessageCloseOrder { OrderId = message.OrderId });
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							this.slOrderCache.Remove(eventArg.Position.positionId);
						}
						if (this.tpOrderCache.ContainsKey(eventArg.Position.positionId))
						{
							var message = this.tpOrderCache[eventArg.Position.positionId];
							message.Status = OrderStatus.Cancelled;
							messages.Enqueue(new MessageCloseOrder { OrderId = this.tpOrderCache[eventArg.Position.positionId].OrderId });
							messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
							this.tpOrderCache.Remove(eventArg.Position.positionId);
						}
					}
					else
					{
						// The order must be in ordersCache; its history entry is built before the
						// order is removed.
						var message = this.CreateOpenOrderMessage(this.ordersCache[eventArg.Order.orderId]);
						message.Status = OrderStatus.Cancelled;

						messages.Enqueue(miriNexV20Vendor.CreateOrderHistoryMessage(message));
						messages.Enqueue(miriNexV20Vendor.CreateCloseOrderMessage(new miriNexOrder { MetaData = eventArg.Order, AccountId = eventArg.ctidTraderAccountId }));
						this.ordersCache.Remove(eventArg.Order.orderId);
					}
					break;
			}

			// A closing deal sets the balance from the deal, adds the position commission plus the
			// closing commission to the realized fee, and adds gross profit plus that fee to
			// realized P/L. A deposit or withdrawal only sets the balance.
			if (this.accountsCache.TryGetValue(eventArg.ctidTraderAccountId, out var accountCache))
			{
				if (eventArg.Deal?.closePositionDetail != null)
				{
					var fee = eventArg.Position.Commission + eventArg.Deal.closePositionDetail.Commission.FromMonetary();
					accountCache.Balance = eventArg.Deal.closePositionDetail.Balance.FromMonetary();
					accountCache.RealizedFee += fee;
					accountCache.RealizedPnL += eventArg.Deal.closePositionDetail.grossProfit.FromMonetary() + fee;
				}

				if (eventArg.depositWithdraw != null)
				{
					accountCache.Balance = eventArg.depositWithdraw.Balance.FromMonetary();
				}

				messages.Enqueue(this.CreateMessageAccount(accountCache));
			}

			// Messages are pushed only after all cache changes, so the account message already
			// reflects this event.
			while (messages.Count > 0)
			{
				this.PushMessage(messages.Dequeue());
			}
		}

		/// <summary>
		/// Updates only positions that have both a cached stop-loss order and a cached position.
		/// The existing message is changed in place and pushed as a trailing stop.
		/// </summary>
		private void MiriNexClient_OnTrailingChanged(ProtoOATrailingSLChangedEvent eventArg)
		{
			if (!this.slOrderCache.TryGetValue(eventArg.positionId, out var message))
				return;

			if (!this.positionsCache.TryGetValue(eventArg.positionId, out _))
				return;

			message.TriggerPrice = eventArg.stopPrice;
			message.OrderTypeId = "Tr.stop";
			this.PushMessage(message);
        }

        /// <summary>
        /// Order errors reach the user as a refused deal ticket; a null event gives an empty text.
        /// </summary>
        private void MiriNexClient_OnOrderError(ProtoOAOrderErrorEvent eventArg)
		{
            this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(eventArg?.Description ?? string.Empty));
		}

		/// <summary>
		/// Runs on the remove processor. It drops the position and releases its conversion symbol,
		/// keeping the spot subscription while a terminal subscription still uses it. The
		/// unsubscribe request times out after 5 seconds.
		/// </summary>
		private void RemovePositionProcessor_OnProcess(miriNexPosition position)
		{
			this.positionsCache.Remove(position.MetaData.positionId);
			if (position.ConversionSymbol == null)
				return;

			long symbolId = position.ConversionSymbol.symbolId;

			this.pnlSubscribedConversionSymbolsCache.Remove(symbolId);
			if (!this.terminalQuoteSubscribedSymbolsCache.ContainsKey(symbolId))
			{
				this.miriNexClient.UnsubscribeSpots(position.AccountId, symbolId, new CancellationTokenSource(5000).Token, out _);
				this.asksBySymbolCache.Remove(symbolId);
				this.bidsBySymbolCache.Remove(symbolId);
			}
		}

		/// <summary>
		/// Runs on the add processor. It asks the server for the symbol that converts the quote
		/// asset to the deposit asset, then subscribes to its spots with a 5-second timeout unless
		/// spots are already subscribed for the terminal or for P/L.
		/// </summary>
		private void AddPositionProcessor_OnProcess(miriNexPosition position)
		{
			if (this.symbolsCache.TryGetValue(position.MetaData.tradeData.symbolId, out var symbol))
			{
				// The position's account must be in accountsCache, otherwise the indexer throws.
				var conversionSymbol = this.miriNexClient.GetConversionSymbol(position.AccountId, this.accountsCache[position.AccountId].Trader.depositAssetId, symbol.MetaInfo.quoteAssetId, out var error);
				if (error == null)
					position.ConversionSymbol = conversionSymbol;

				// Without a conversion symbol, CalculatePnL keeps the quoting currency. A
				// cross-reverse pair quotes in the deposit asset, so CalculatePnL multiplies by
				// its rate instead of dividing.
				if (conversionSymbol == null)
					return;

				// Compared against the position account's deposit asset.
				position.IsCrossReverse = conversionSymbol.quoteAssetId == this.accountsCache[position.AccountId].Trader.depositAssetId;

				if (!this.terminalQuoteSubscribedSymbolsCache.ContainsKey(conversionSymbol.symbolId) && !this.pnlSubscribedConversionSymbolsCache.ContainsKey(conversionSymbol.symbolId))
				{
					this.miriNexClient.SubscribeSpots(position.AccountId, conversionSymbol.symbolId, new CancellationTokenSource(5000).Token, out _);
					this.pnlSubscribedConversionSymbolsCache[conversionSymbol.symbolId] = null;
				}
			}
		}

		/// <summary>
		/// Returns one forex container, Monday to Friday, with a Main session that starts and ends
		/// at the same UTC time of day computed in the constructor.
		/// </summary>
		public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
		{
			// forex sessions implementation
			var forexSessionsContainer = new MessageSessionsContainer
			{
				Id = FOREX_SESSION_ID,
				Name = "Forex",
				SessionsSets = new[]
				{
					new SessionsSet
					{
						Days = new[]{ DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday },
						Sessions = new[] {new Session("Main", forexSessionTimeStart, forexSessionTimeStart, SessionType.Main)}
					}
				}
			};

			return new List<MessageSessionsContainer> { forexSessionsContainer };
		}
	}
}
