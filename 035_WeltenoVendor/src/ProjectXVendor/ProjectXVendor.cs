/*
 * Connects the trading platform to a remote futures-trading service through the Vendor contract.
 * It covers connection, symbol lookup, history, order entry, reports and real-time streams, and
 * every remote call goes through one client created in Connect. Connect validates the settings,
 * picks a rules provider by server name and logs in, then fills the account, position and order
 * caches before subscribing each account's user data. OnConnected then attaches the client's event
 * handlers and arms a one-minute position resync timer. Request methods read those caches and a
 * contract cache that the symbol queries fill lazily, while the order, position and account
 * callbacks keep the caches current and push platform messages. Callbacks for a lost signal, a
 * user disconnect or a removed account only set flags, which Ping later turns into a disconnected
 * state.
 */
using ProjectXVendor.API;
using ProjectXVendor.API.Clients;
using ProjectXVendor.API.REST.Models;
using ProjectXVendor.API.REST.Requests;
using ProjectXVendor.API.REST.Responses;
using ProjectXVendor.API.RTD.Models;
using ProjectXVendor.Rules;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace ProjectXVendor
{
    [Obfuscation(Exclude = true)]
    public class ProjectXVendor : Vendor
    {
        /// <summary>
        /// Created anew on each Connect; every other member that uses it assumes Connect has
        /// already run and assigned it.
        /// </summary>
        private ProjectXClient client;
        /// <summary>
        /// Visible accounts keyed by the string form of the account id; filled in Connect and by
        /// account updates, and iterated by history, trade and report queries, by the resync timer
        /// and by Disconnect.
        /// </summary>
        private readonly Dictionary<string, ProjectXAccount> accountsCache;
        /// <summary>
        /// Contracts keyed by contract id, filled lazily by the symbol queries; PlaceOrder,
        /// ModifyOrder, the subscriptions and CalculatePnL act only on ids already found here.
        /// </summary>
        private readonly Dictionary<string, ProjectXContract> contractCache;
        /// <summary>
        /// Open positions keyed by the string form of the position id; written by Connect, by
        /// position callbacks and by the resync timer, the last two under
        /// positionsSynchronizeLocker.
        /// </summary>
        private readonly Dictionary<string, ProjectXPosition> positionsCache;
        /// <summary>
        /// Working orders keyed by the string form of the order id; an Open update inserts or
        /// replaces an entry, and a Cancelled or Filled update removes it.
        /// </summary>
        private readonly Dictionary<string, ProjectXOrder> ordersCache;
        /// <summary>
        /// Holds the last tick timestamp pushed for each contract id, so that each contract's trade
        /// times stay strictly increasing.
        /// </summary>
        private readonly Dictionary<string, long> lastTimeCache;

        /// <summary>
        /// Set when the client signals shutdown; while it is true, Ping reports a disconnect.
        /// </summary>
        private bool needRecconect;
        /// <summary>
        /// Set when the client reports a user disconnect; Ping then also tells the platform to stop
        /// reconnecting.
        /// </summary>
        private bool needDisconnect;
        /// <summary>
        /// Set when an account that is already cached arrives marked as not visible.
        /// </summary>
        private bool needDisconnectBecauseAccountDeleted;
        /// <summary>
        /// Guards the writes of the three disconnect flags.
        /// </summary>
        private readonly object lockObject;
        /// <summary>
        /// Chosen in Connect from the server name and read by GetRules, so GetRules needs a
        /// completed Connect.
        /// </summary>
        private IProjectXRulesProvider rulesProvider;
        /// <summary>
        /// Username from the latest Connect call, stored before the empty check, so it can hold an
        /// empty string.
        /// </summary>
        private string cachedUserName;
        /// <summary>
        /// Created stopped and armed only in OnConnected, so no resync pass can run before Connect
        /// has filled the caches.
        /// </summary>
        private readonly System.Threading.Timer positionsSynchronizeTimer;
        /// <summary>
        /// Makes position callbacks and the resync pass take turns, so each of them sees
        /// positionsCache in one consistent state.
        /// </summary>
        private readonly object positionsSynchronizeLocker;

        public ProjectXVendor()
        {
            this.accountsCache = new Dictionary<string, ProjectXAccount>();
            this.contractCache = new Dictionary<string, ProjectXContract>();
            this.positionsCache = new Dictionary<string, ProjectXPosition>();
            this.ordersCache = new Dictionary<string, ProjectXOrder>();
            this.lastTimeCache = new Dictionary<string, long>();
            // A due time and period of -1 leave the timer disabled until OnConnected calls Change.
            this.positionsSynchronizeTimer = new System.Threading.Timer(this.PositionsSynchronizeTimerTick, null, -1, -1);
            this.positionsSynchronizeLocker = new object();
            this.lockObject = new object();
        }

        /// <summary>
        /// Describes the connection form: one group holding a username, a password and a server
        /// selector whose choices are the names in AvailableServers, with the first name as
        /// default. Connect reads these items back by the same group and item names, so renaming an
        /// item here needs the same change in Connect.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            var availableServers = new List<SelectItem>();
            foreach (var s in ProjectXUtils.AvailableServers)
                availableServers.Add(new SelectItem(s.Name, s.Name));

            return new VendorMetaData()
            {
                VendorName = "ProjectX",
                GetDefaultConnections = () => new List<ConnectionInfo>()
                {
                    Vendor.CreateDefaultConnectionInfo(typeof (ProjectXVendor).Assembly, "ProjectX", "ProjectX",
                        "projectx.svg", "ProjectX")
                },
                GetConnectionParameters = () => new List<SettingItem>()
                {
                    (SettingItem) new SettingItemGroup("ConnectionGroup", (IList<SettingItem>) new List<SettingItem>()
                    {
                        (SettingItem) new SettingItemString("Username", string.Empty)
                        {
                            Text = loc.key("Username")
                        },
                        (SettingItem) new SettingItemPassword("Password", new PasswordHolder(""))
                        {
                            Text = loc.key("Password")
                        },
                        (SettingItem) new SettingItemSelectorLocalized("Server", availableServers.First(),
                            availableServers)
                    })
                }
            };
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Fails at once, before any setting is read or any request is sent, when no network
            // interface is available.
            if (!NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._("Network unavailable"));

            IList<SettingItem> connectionSettings = connectRequestParameters.ConnectionSettings;
            string username = "";
            string password = "";
            string serverName = "";
            var settingItem1 = (connectionSettings.GetItemByPath("ConnectionGroup", "Username"));
            if (settingItem1 != null && settingItem1.Value != null)
                username = settingItem1.Value.ToString();
            cachedUserName = username;

            if (string.IsNullOrEmpty(username))
                return ConnectionResult.CreateFail(loc._("Username is empty"));

            var settingItem2 = (connectionSettings.GetItemByPath("ConnectionGroup", "Password"));
            if (settingItem2 != null && settingItem2.Value != null)
                password = (((PasswordHolder)settingItem2.Value)?.Password?.ToString());

            if (string.IsNullOrEmpty(password))
                return ConnectionResult.CreateFail(loc._("Password is empty"));

            var settingItem3 = (connectionSettings.GetItemByPath("ConnectionGroup", "Server"));
            if (settingItem3 != null && settingItem3.Value != null)
                serverName = (((SelectItem)settingItem3.Value)?.Value?.ToString());

            if (string.IsNullOrEmpty(serverName))
                return ConnectionResult.CreateFail(loc._("Server parameter is empty"));

            // The name must match an entry of AvailableServers, because First throws when no entry
            // matches.
            var server = ProjectXUtils.AvailableServers.First(s => s.Name == serverName);

            // Any server name without a dedicated rules provider falls back to the base provider.
            switch (serverName)
            {
                case "LorbezaX":
                    rulesProvider = new ProjectXLorbezaRulesProvider();
                    break;
                case "ZenvoMex":
                    rulesProvider = new ProjectXZenvoMexRulesProvider();
                    break;
                default:
                    rulesProvider = new ProjectXBaseRulesProvider();
                    break;
            }

            // Each server supplies its own REST endpoint plus separate real-time endpoints for
            // market data and user data.
            var settings = ProjectXUtils.CreateClientSettings(server.RestEndpoint, server.MarketRTD, server.UserRTD);
            this.client = new ProjectXClient(username, password, settings);

            // A login failure returns the client's error text. The same error variable is reused
            // as the out target by every later call in this method.
            if (client.Connect(connectRequestParameters.CancellationToken, out var error))
            {
                // Hidden accounts are filtered out here, so they never enter the cache and get no
                // subscriptions.
                var accounts = client.GetAccount(connectRequestParameters.CancellationToken, out error)
                    .Where(a => a.IsVisible);

                // A failed account load fails the connection.
                if (!string.IsNullOrEmpty(error))
                {
                    return ConnectionResult.CreateFail(error);
                }

                // A login that yields no visible account is treated as a failed connection.
                if (!accounts.Any())
                {
                    return ConnectionResult.CreateFail("Accounts not found");
                }

                // For each account, positions and orders are loaded before its user-data stream is
                // subscribed. Any load error fails the whole connection, even when earlier
                // accounts are already cached and subscribed. A duplicate id keeps the entry seen
                // first.
                foreach (var a in accounts)
                {
                    if (!this.accountsCache.ContainsKey(a.Id.ToString()))
                    {
                        this.accountsCache.Add(a.Id.ToString(), a);
                    }

                    // getting open positions
                    var positions = this.client.GetOpenPositions(a.Id, connectRequestParameters.CancellationToken, out error);
                    if (!string.IsNullOrEmpty(error))
                        return ConnectionResult.CreateFail(error);
                    foreach (var p in positions)
                    {
                        if (!this.positionsCache.ContainsKey(p.Id.ToString()))
                        {
                            this.positionsCache.Add(p.Id.ToString(), p);
                        }
                    }

                    // getting open orders
                    var orders = this.client.GetOpenOrders(a.Id, connectRequestParameters.CancellationToken, out error);
                    if (!string.IsNullOrEmpty(error))
                        return ConnectionResult.CreateFail(error);
                    foreach (var o in orders)
                    {
                        if (!this.ordersCache.ContainsKey(o.Id.ToString()))
                        {
                            this.ordersCache.Add(o.Id.ToString(), o);
                        }
                    }

                    this.client.SubscribeUserData(a.Id);
                }

                // Account-level updates are subscribed once, after every per-account stream has
                // been set up.
                this.client.SubscribeAccounts();
            }
            else
            {
                return ConnectionResult.CreateFail(error);
            }

            return ConnectionResult.CreateSuccess("");
        }

        /// <summary>
        /// Runs after a successful Connect and attaches every client event, so the handlers start
        /// writing to caches that Connect has already filled. It then arms the resync timer to fire
        /// first after one minute and every minute after that.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            this.client.OnNewQuote += this.Client_OnNewQuote;
            this.client.OnNewLast += this.Client_OnNewLast;
            this.client.OnNewDayBar += this.Client_OnNewDayBar;
            this.client.OnNewOrderBookSnapshot += this.Client_OnNewOrderBookSnapshot;
            this.client.OnNewOrderBookUpdate += this.Client_OnNewOrderBookUpdate;
            this.client.OnAccountsUpdated += this.Client_OnAccountsUpdated;
            this.client.OnOrdersUpdated += this.Client_OnOrdersUpdated;
            this.client.OnPositionsUpdated += this.Client_OnPositionsUpdated;
            this.client.OnTradesUpdated += this.Client_OnTradesUpdated;
            this.client.OnShutdownSignal += this.Client_OnShutdownSignal;
            this.client.OnUserDisconnect += this.Client_OnUserDisconnect;
            this.positionsSynchronizeTimer.Change(TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1));
            base.OnConnected(token);
        }

        /// <summary>
        /// Detaches the same handlers OnConnected attached and unsubscribes account updates and
        /// each cached account's user data. It then disposes the timer. The null check covers a
        /// Connect that failed before it created a client.
        /// </summary>
        public override void Disconnect()
        {
            if (this.client != null)
            {
                this.client.OnNewQuote -= Client_OnNewQuote;
                this.client.OnNewLast -= Client_OnNewLast;
                this.client.OnNewDayBar -= Client_OnNewDayBar;
                this.client.OnNewOrderBookSnapshot -= Client_OnNewOrderBookSnapshot;
                this.client.OnNewOrderBookUpdate -= Client_OnNewOrderBookUpdate;
                this.client.OnAccountsUpdated -= Client_OnAccountsUpdated;
                this.client.OnOrdersUpdated -= Client_OnOrdersUpdated;
                this.client.OnPositionsUpdated -= Client_OnPositionsUpdated;
                this.client.OnTradesUpdated -= Client_OnTradesUpdated;
                this.client.UnsubscribeAccounts();
                this.client.OnShutdownSignal -= Client_OnShutdownSignal;
                this.client.OnUserDisconnect -= Client_OnUserDisconnect;

                // Iterates accountsCache, so accounts subscribed in Connect and accounts added
                // later by an account update are both unsubscribed.
                foreach (var a in this.accountsCache)
                {
                    this.client.UnsubscribeUserData(a.Value.Id);
                }

                // The client's Disconnect is asynchronous; it runs on the thread pool without
                // being awaited, so this method returns before the client has closed.
                Task.Run(async () =>
                {
                    await this.client.Disconnect();
                });
            }
            // Disposing the timer stops all further resync passes.
            this.positionsSynchronizeTimer.Dispose();
            base.Disconnect();
        }

        /// <summary>
        /// Checks the flags in a fixed order: a lost signal takes precedence over a user
        /// disconnect, which takes precedence over a deleted account. Only the user-disconnect case
        /// sets StopReconnecting; the other two leave the platform free to reconnect. With no flag
        /// set, it reports OK together with the client's round-trip time.
        /// </summary>
        public override PingResult Ping()
        {
            if (this.needRecconect)
            {
                Core.Instance.Loggers.Log("ProjectX: lost signal");
                return PingResult.Disconnected();
            }

            if (this.needDisconnect)
            {
                Core.Instance.Loggers.Log("ProjectX: user disconnected");
                var reconnectResult = PingResult.Disconnected();
                reconnectResult.StopReconnecting = true;
                return reconnectResult;
            }

            if (this.needDisconnectBecauseAccountDeleted)
            {
                Core.Instance.Loggers.Log("ProjectX: account deleted");
                return PingResult.Disconnected();
            }

            return new PingResult()
            {
                State = PingEnum.OK,
                RoundTripTime = this.client.RoundTripTime
            };
        }

        /// <summary>
        /// Delegates to the provider chosen in Connect.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return this.rulesProvider.GetRules(token);
        }
        #region Request
        /// <summary>
        /// Builds the messages from the cached accounts only and makes no remote call.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            var resultAccounts = new List<MessageAccount>();
            foreach (var account in this.accountsCache)
            {
                resultAccounts.Add(this.CreateAccountMessage(account.Value));
            }
            return resultAccounts.OrderBy(a => a.AccountName).ToList(); // add sorting by name to see it in all appls same
        }

        /// <summary>
        /// Turns on the non-fixed symbol path, which GetNonFixedSymbol serves.
        /// </summary>
        public override bool AllowNonFixedList { get => true; }
        /// <summary>
        /// Only futures are offered.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            var result = new MessageSymbolTypes();
            result.SymbolTypes = new SymbolType[] { SymbolType.Futures };
            return result;
        }

        /// <summary>
        /// A single USD asset, matching the USD asset id used in the account, PnL and trade
        /// messages.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var result = new List<MessageAsset>();

            result.Add(new MessageAsset()
            {
                Id = "USD",
                Name = "USD",
                MinimumChange = 0.01d
            });

            return result;
        }

        /// <summary>
        /// One fixed exchange, with the same id that every symbol message in this class uses.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            var exchanges = new List<MessageExchange>();
            exchanges.Add(new MessageExchange() { Id = "CME", ExchangeName = "CME" });
            return exchanges;
        }

        /// <summary>
        /// Sends one remote query for each root in a fixed list. A contract is kept only when its
        /// name minus the last two characters equals the queried root: a returned MESH6 gives MES
        /// and is dropped from the ES query. Every kept contract is cached. An error on any root
        /// returns the symbols gathered so far and skips the remaining roots.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var symbols = new List<MessageSymbol>();
            foreach (var root in new string[] { "ES", "MES", "NQ", "MNQ", "MGC", "RTY", "CL", "YM", "GC", "HG", "SI", "SIL", "M2K", "NKD", "MCL", "QM", "PL", "NG", "QG", "MYM", "6A", "M6A", "6B", "6C", "6E", "M6E", "6J", "6S", "E7", "6M" })
            {
                var contracts = this.client.GetContracts(root, token, out var error);
                if (!string.IsNullOrEmpty(error))
                    return symbols;

                foreach (var c in contracts)
                {
                    if (this.GenerateRoot(c.Name) != root)
                        continue;

                    var symbol = this.CreateSymbolMessage(c);
                    if (!this.contractCache.ContainsKey(symbol.Id))
                        this.contractCache.Add(symbol.Id, c);

                    symbols.Add(symbol);
                }
            }
            return symbols;
        }

        /// <summary>
        /// Searches with the user's filter text and caches each contract found. Duplicate ids are
        /// removed by keeping the first symbol in each id group. Any error yields an empty list.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var symbols = new List<MessageSymbolInfo>();
            var contracts = client.GetContracts(requestParameters.FilterName, requestParameters.CancellationToken, out var error);
            if (!string.IsNullOrEmpty(error))
                return symbols;

            foreach (var c in contracts)
            {
                var symbol = new MessageSymbolInfo(c.Id)
                {
                    Name = c.Name,
                    Root = this.GenerateRoot(c.Name),
                    ExchangeId = "CME",
                    SymbolType = SymbolType.Futures,
                    Description = c.Description
                };

                if (!this.contractCache.ContainsKey(symbol.Id))
                    this.contractCache.Add(symbol.Id, c);

                symbols.Add(symbol);
            }

            return symbols.GroupBy(x => x.Id).Select(x => x.FirstOrDefault()).ToList();
        }

        /// <summary>
        /// Serves the symbol from the contract cache, or else fetches that single contract and
        /// caches it. A fetch error returns null.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            if (!this.contractCache.TryGetValue(requestParameters.SymbolId, out var contract))
            {
                contract = this.client.GetContract(requestParameters.SymbolId, requestParameters.CancellationToken, out var error);
                if (!string.IsNullOrEmpty(error))
                    return null;

                this.contractCache.Add(contract.Id, contract);
            }

            return new MessageSymbol(this.CreateSymbolMessage(contract));
        }

        /// <summary>
        /// Lists the contracts of one root and applies the same root filter as GetSymbols, so
        /// contracts whose names derive a different root are dropped. Each kept contract is cached,
        /// and an error gives an empty list.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();
            var contracts = client.GetContracts(requestParameters.Root, requestParameters.CancellationToken, out var error);
            if (!string.IsNullOrEmpty(error))
                return result;

            foreach (var c in contracts)
            {
                var cycle = GenerateRoot(c.Name);
                if (cycle != requestParameters.Root)
                    continue;

                var symbol = new MessageSymbolInfo(c.Id)
                {
                    Name = c.Name,
                    Root = cycle,
                    ExchangeId = "CME",
                    SymbolType = SymbolType.Futures,
                    Description = c.Description
                };

                if (!this.contractCache.ContainsKey(symbol.Id))
                    this.contractCache.Add(symbol.Id, c);

                result.Add(symbol);
            }

            return result;
        }

        /// <summary>
        /// Advertises time aggregation only. Time bars come from Last prices, while the tick
        /// history types listed are Last and BidAsk.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return new HistoryMetadata()
            {
                AllowedAggregations = new string[] { "Time" },
                AllowedPeriodsHistoryAggregationTime = new Period[]
                {
                    Period.SECOND1,
                    Period.MIN1,
                    Period.MIN3,
                    Period.MIN5,
                    Period.MIN15,
                    Period.MIN30,
                    Period.HOUR1,
                    Period.HOUR2,
                    Period.HOUR4,
                    Period.HOUR6,
                    Period.HOUR12,
                    Period.DAY1,
                    Period.MONTH1
                },
                AllowedHistoryTypesHistoryAggregationTick = new HistoryType[] { HistoryType.Last, HistoryType.BidAsk },
                AllowedHistoryTypesHistoryAggregationTime = new HistoryType[] { HistoryType.Last },
                DownloadingStep_Tick = TimeSpan.FromHours(1),
                DownloadingStep_Minute = TimeSpan.FromDays(1),
                DownloadingStep_Second = TimeSpan.FromHours(1),
                BuildUncompletedBars = true,
            };
        }

        /// <summary>
        /// Fetches time bars by paging backwards from ToTime towards FromTime. Each bar moves
        /// endTime to its own time, so the next request ends at the oldest bar seen, which assumes
        /// the client returns newest bars first. Paging stops when a bar at or before FromTime
        /// appears or a batch holds fewer than 1000 bars. The list is then reversed so that it runs
        /// oldest first.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // A null symbol, like any aggregation other than time, returns an empty list.
            if (requestParameters.Symbol == null)
                return new List<IHistoryItem>();

            if (requestParameters.Aggregation is HistoryAggregationTime aggregationTime)
            {
                var result = new List<IHistoryItem>();

                var symbolId = requestParameters.SymbolId;
                var startTime = requestParameters.FromTime;
                var endTime = requestParameters.ToTime;
                var hasMore = true;
                while (hasMore)
                {
                    // On cancellation, the bars gathered so far are returned unreversed, that is
                    // newest first.
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return result;

                    var bars = this.client.GetCandleHistory(symbolId, startTime, endTime, aggregationTime, requestParameters.CancellationToken, out var error);
                    // An error discards every bar gathered so far and shows the error to the user
                    // as a refused deal ticket.
                    if (!string.IsNullOrEmpty(error))
                    {
                        this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                        return new List<IHistoryItem>();
                    }

                    foreach (var bar in bars)
                    {
                        result.Add(new HistoryItemBar()
                        {
                            Close = (double)bar.Close,
                            Open = (double)bar.Open,
                            High = (double)bar.High,
                            Low = (double)bar.Low,
                            TicksLeft = bar.Time.Ticks,
                            Volume = (double)bar.Volume
                        });

                        endTime = bar.Time;
                        // The bar that reaches FromTime is added before the loop stops: with
                        // FromTime at 10:00, a bar stamped 10:00 is kept.
                        if (bar.Time <= startTime)
                        {
                            hasMore = false;
                            break;
                        }
                    }

                    // A batch of 1000 or more bars means more bars may remain, so the loop repeats
                    // with the moved endTime.
                    if (bars.Count() < 1000)
                        hasMore = false;
                }
                result.Reverse();
                return result;
            }

            return new List<IHistoryItem>();
        }
        /// <summary>
        /// Computes gross PnL from the cached position's direction and the contract's tick data,
        /// and falls back to the base calculation when the position or its contract is not cached.
        /// Longs are valued at the bid and shorts at the ask, and TickValue divided by TickSize
        /// gives the value per price unit. Example: a tick of 0.25 worth 12.5 gives 50 per point,
        /// so a long of 2 opened at 100 with a bid of 101 yields (101 - 100) * 50 * 2 = 100.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!this.positionsCache.TryGetValue(parameters.PositionId, out var position) ||
                !this.contractCache.TryGetValue(position.ContractId, out var contract))
                return base.CalculatePnL(parameters);

            double pnl = 0;
            if (position.PositionType == ProjectXPositionType.Long)
            {
                pnl = (parameters.Symbol.Bid - parameters.OpenPrice) * (contract.TickValue / contract.TickSize) * parameters.Quantity;
            }
            else
            {
                pnl = (parameters.OpenPrice - parameters.Symbol.Ask) * (contract.TickValue / contract.TickSize) * parameters.Quantity;
            }

            var pnlItem = new PnLItem
            {
                AssetID = "USD",
                Value = pnl
            };

            return new PnL
            {
                GrossPnL = pnlItem
            };
        }

        /// <summary>
        /// All four types are offered with Day time in force only. PlaceOrder recognises them by
        /// the ids Limit, Stop, Market and Tr.stop.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var result = new List<OrderType>();
            result.Add(new MarketOrderType(TimeInForce.Day));
            result.Add(new LimitOrderType(TimeInForce.Day));
            result.Add(new StopOrderType(TimeInForce.Day));
            result.Add(new TrailingStopOrderType(TimeInForce.Day));
            return result;
        }
        #endregion

        #region Trading
        /// <summary>
        /// Served from positionsCache without a remote call.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var result = new List<MessageOpenPosition>();
            foreach (var pos in this.positionsCache.Values)
            {
                result.Add(this.CreatePositionMessage(pos));
            }
            return result;
        }
        /// <summary>
        /// Served from ordersCache without a remote call.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var ord in this.ordersCache.Values)
            {
                result.Add(this.CreateOpenOrderMessage(ord));
            }
            return result;
        }

        /// <summary>
        /// Every validation failure returns the same preset error. The contract must already be
        /// cached, the quantity must be neither NaN nor zero, and the account id must parse as an
        /// int. The quantity is cast, so 2.9 becomes 2, and side value 0 maps to 0 while any other
        /// value maps to 1. A null reply from the client keeps the preset error; a successful reply
        /// returns the new order id.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
            if (!this.contractCache.TryGetValue(parameters.SymbolId, out var contract))
                return result;

            if (parameters.Quantity.IsNanOrDefault() || !int.TryParse(parameters.AccountId, out var accId))
                return result;

            ProjectXRestResponsePlaceOrder o = null;
            var request = new ProjectXPlaceOrderRequest
            {
                AccountId = accId,
                ContractId = contract.Id,
                Side = (uint)parameters.Side == 0 ? 0 : 1,
                Size = (int)parameters.Quantity
            };

            // Limit requires a price and Stop requires a trigger price; Market sends neither
            // field.
            if (parameters.OrderTypeId == "Limit")
            {
                request.OrderType = ProjectXOrderType.Limit;

                if (parameters.Price.IsNanOrDefault())
                    return result;

                request.LimitPrice = parameters.Price;
            }
            else if (parameters.OrderTypeId == "Stop")
            {
                request.OrderType = ProjectXOrderType.Stop;

                if (parameters.TriggerPrice.IsNanOrDefault())
                    return result;

                request.StopPrice = parameters.TriggerPrice;
            }
            else if (parameters.OrderTypeId == "Market")
            {
                request.OrderType = ProjectXOrderType.Market;
            }
            else if (parameters.OrderTypeId == "Tr.stop")
            {
                request.OrderType = ProjectXOrderType.TrailingStop;

                if (parameters.TrailOffset.IsNanOrDefault())
                    return result;

                // Places the trailing price TrailOffset ticks from the current quote: above the
                // ask for a buy, below the bid for a sell. Example: a buy with ask 100, offset 4
                // and tick 0.25 gives 100 + 4 * 0.25 = 101.
                request.TrailPrice = parameters.Side == Side.Buy ? parameters.Symbol.Ask + parameters.TrailOffset * parameters.Symbol.TickSize : parameters.Symbol.Bid - parameters.TrailOffset * parameters.Symbol.TickSize;
            }

            o = this.client.PlaceOrder(request, parameters.CancellationToken);

            if (o != null)
            {
                if (o.Success)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, o.OrderId.Value.ToString());
                else
                    result = TradingOperationResult.CreateError(parameters.RequestId, $"[{o.ErrorCode}] {o.ErrorMessage}");
            }
            
            return result;
        }

        /// <summary>
        /// Only orders present in ordersCache can be cancelled, because the request takes its
        /// account id from the cached order.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
            if (!this.ordersCache.TryGetValue(parameters.OrderId, out var order))
                return result;

            var request = new ProjectXCancelOrderRequest
            {
                AccountId = order.AccountId,
                OrderId = order.Id
            };

            var o = this.client.CancelOrder(request, parameters.CancellationToken);

            if (o != null)
            {
                if (o.Success)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, order.Id.ToString());
                else
                    result = TradingOperationResult.CreateError(parameters.RequestId, $"[{o.ErrorCode}] {o.ErrorMessage}");
            }

            return result;
        }

        /// <summary>
        /// The contract, the order and the account must all be cached, and the account is looked up
        /// by the request's AccountId string. Size is sent only when the quantity differs from the
        /// cached size. Convert.ToInt32 rounds to the nearest integer with ties going to even, so
        /// 2.5 sends 2 and 3.5 sends 4. Each price field is set only for its own order type, so a
        /// Market change sends only the size. Success returns no order id.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
            if (!this.contractCache.TryGetValue(parameters.SymbolId, out var contract))
                return result;

            if (!this.ordersCache.TryGetValue(parameters.OrderId, out var orderInfo))
                return result;

            if (!this.accountsCache.TryGetValue(parameters.AccountId, out var account))
                return result;

            ProjectXRestResponseBase o = null;

            var request = new ProjectXModifyOrderRequest
            {
                AccountId = account.Id,
                OrderId = orderInfo.Id,
            };

            if (parameters.Quantity != orderInfo.Size)
                request.Size = Convert.ToInt32(parameters.Quantity);

            if (parameters.OrderTypeId == "Stop")
            {
                if (parameters.TriggerPrice.IsNanOrDefault())
                    return result;

                request.StopPrice = parameters.TriggerPrice;
            }
            else if (parameters.OrderTypeId == "Limit")
            {
                if (parameters.Price.IsNanOrDefault())
                    return result;

                request.LimitPrice = parameters.Price;
            }
            else if (parameters.OrderTypeId == "Tr.stop")
            {
                if (parameters.TrailOffset.IsNanOrDefault())
                    return result;

                // Uses the same trailing-price formula as PlaceOrder, computed from the quote at
                // the time of the change.
                request.TrailPrice = parameters.Side == Side.Buy ? parameters.Symbol.Ask + parameters.TrailOffset * parameters.Symbol.TickSize : parameters.Symbol.Bid - parameters.TrailOffset * parameters.Symbol.TickSize;
            }

            o = this.client.ModifyOrder(request, parameters.CancellationToken);
            if (o != null)
            {
                if (o.Success)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId);
                else
                    result = TradingOperationResult.CreateError(parameters.RequestId, $"[{o.ErrorCode}] {o.ErrorMessage}");
            }
            
            return result;
        }

        /// <summary>
        /// Closes by the account and contract taken from the cached position. CloseQuantity is
        /// cast, so a partial close of 1.7 sends 1.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, "Incorrect request parameters");
            if (!this.positionsCache.TryGetValue(parameters.Position.Id, out var pos))
                return result;

            var request = new ProjectXClosePositionRequest
            {
                AccountId = pos.AccountId,
                ContractId = pos.ContractId,
                Size = (int)parameters.CloseQuantity
            };

            var o = this.client.ClosePosition(request, parameters.CancellationToken);
            if (o != null)
            {
                if (o.Success)
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, pos.Id.ToString());
                else
                    result = TradingOperationResult.CreateError(parameters.RequestId, $"[{o.ErrorCode}] {o.ErrorMessage}");
            }

            return result;
        }

        /// <summary>
        /// Queries each cached account in turn. An account whose query fails is skipped without
        /// notice, so the result can be partial.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            var result = new List<MessageOrderHistory>();
            foreach (var account in this.accountsCache)
            {
                var orders = this.client.GetOrdersHistory(account.Value.Id, parameters.From, parameters.To, parameters.CancellationToken, out var error);
                if (string.IsNullOrEmpty(error))
                {
                    foreach (var o in orders)
                    {
                        result.Add(new MessageOrderHistory(this.CreateOpenOrderMessage(o)));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Lets the platform keep trade history in local storage.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new TradesHistoryMetadata() { AllowLocalStorage = true };
        }

        /// <summary>
        /// Follows the same per-account pattern as GetOrdersHistory, so accounts whose query fails
        /// are skipped.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var result = new List<MessageTrade>();
            foreach (var account in this.accountsCache)
            {
                var trades = this.client.GetTrades(account.Value.Id, parameters.From, parameters.To, parameters.CancellationToken, out var error);
                if (string.IsNullOrEmpty(error))
                {
                    foreach (var trade in trades)
                    {
                        result.Add(this.CreateTradeMessage(trade));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Declares a single report with id 0, whose Symbol, From and To settings
        /// GenerateOrderReport reads by name.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return new List<MessageReportType>()
            {
                new MessageReportType()
                {
                    Id = 0,
                    Name = loc._("Get orders history"),
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSymbol("Symbol"),
                        new SettingItemDateTime("From", default(DateTime)),
                        new SettingItemDateTime("To", default(DateTime))
                    }
                }
            };
        }

        /// <summary>
        /// Any report id other than 0 yields null.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            if (reportRequestParameters.ReportType.Id == 0)
                return this.GenerateOrderReport(reportRequestParameters);            
            else
                return null;
        }

        /// <summary>
        /// Builds a nine-column report of historical orders for one symbol across every cached
        /// account. It needs the symbol and both dates, with start not after end. When any check
        /// fails, the report comes back with its columns and no rows. Both dates are converted from
        /// the platform's selected time zone to UTC before querying.
        /// </summary>
        private Report GenerateOrderReport(ReportRequestParameters parameters)
        {
            var result = new Report();
            result.AddColumn("Account Id", ComparingType.String);
            result.AddColumn("Symbol Id", ComparingType.String);
            result.AddColumn("Order Id", ComparingType.String);
            result.AddColumn("Price", ComparingType.Double);
            result.AddColumn("Size", ComparingType.Double);
            result.AddColumn("Order type", ComparingType.String);
            result.AddColumn("Side", ComparingType.String);
            result.AddColumn("State", ComparingType.String);
            result.AddColumn("Time", ComparingType.DateTime);

            // MinValue marks a date that was not supplied; the check further down rejects it.
            var start = DateTime.MinValue;
            var end = DateTime.MinValue;
            var symbolReportParameter = parameters.ReportType.Settings.GetItemByName("Symbol");
            var symbolId = (symbolReportParameter?.Value as Symbol)?.Id;

            if (string.IsNullOrEmpty(symbolId))
            {
                return result;
            }

            // An uncached contract is fetched and then cached under the report's symbol id.
            if (!this.contractCache.TryGetValue(symbolId, out var contract))
            {
                contract = this.client.GetContract(symbolId, parameters.CancellationToken, out var error);
                if (!string.IsNullOrEmpty(error))
                {
                    return result;
                }

                this.contractCache.Add(symbolId, contract);
            }

            var fromReportParameter = parameters.ReportType.Settings.GetItemByName("From");
            if (fromReportParameter != null)
                start = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)fromReportParameter.Value);

            var toReportParameter = parameters.ReportType.Settings.GetItemByName("To");
            if (toReportParameter != null)
                end = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)toReportParameter.Value);

            if (start == DateTime.MinValue || end == DateTime.MinValue)
            {
                return result;
            }

            if (start > end)
            {
                return result;
            }
            foreach (var account in this.accountsCache)
            {
                var orders = this.client.GetOrdersHistory(account.Value.Id, start, end, parameters.CancellationToken, out var error);
                // A failed account query is shown to the user as a refused deal ticket, and the
                // loop still moves on to that account's orders.
                if (!string.IsNullOrEmpty(error))
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error ?? "History orders report: Unknown error"));
                }

                foreach (var o in orders)
                {
                    // Keeps only the orders of the chosen contract.
                    if (o.ContractId != contract.Id)
                        continue;

                    // Cells are added in the same order as the columns above, so changing one list
                    // requires changing the other.
                    var row = new ReportRow();
                    row.AddCell(o.AccountId, null);
                    row.AddCell(o.ContractId, null);
                    row.AddCell(o.Id, null);
                    // Price shows the limit price, or else the stop price, or else 0, so a market
                    // order shows 0.
                    row.AddCell(o.LimitPrice ?? o.StopPrice ?? 0, null);
                    row.AddCell(o.Size, null);
                    row.AddCell(o.OrderType, null);
                    // Side value 0 means Buy, matching the other message builders.
                    row.AddCell(o.Side == 0 ? Side.Buy : Side.Sell, null);
                    row.AddCell(o.Status.GetOrderStatus(), null);
                    row.AddCell(o.CreationTime, null);

                    result.Rows.Add(row);
                }
            }
            return result;
        }

        #endregion

        #region RTD

        /// <summary>
        /// Only contracts already cached can be subscribed; other symbols are ignored. Each
        /// subscribe type maps to one client stream, and any other type does nothing.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!this.contractCache.TryGetValue(parameters.SymbolId, out var contract))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    this.client.SubscribeQuote(contract);
                    break;
                case SubscribeQuoteType.Level2:
                    this.client.SubscribeLevel2(contract);
                    break;
                case SubscribeQuoteType.Last:
                    this.client.SubscribeLast(contract);
                    break;
            }
        }

        /// <summary>
        /// Mirrors SubscribeSymbol, so an uncached symbol or an unmatched type unsubscribes
        /// nothing.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!this.contractCache.TryGetValue(parameters.SymbolId, out var contract))
                return;

            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    this.client.UnsubscribeQuote(contract);
                    break;
                case SubscribeQuoteType.Level2:
                    this.client.UnsubscribeLevel2(contract);
                    break;
                case SubscribeQuoteType.Last:
                    this.client.UnsubscribeLast(contract);
                    break;
            }
        }
        #endregion

        #region Callback events
        /// <summary>
        /// Pushes bid and ask with their sizes as one quote, stamped with the quote's own time.
        /// </summary>
        private void Client_OnNewQuote(ProjectXContract symbol, ProjectXQuoteItem quote)
        {
            var q = new Quote(symbol.Id, quote.Bid, quote.BidSize, quote.Ask, quote.AskSize, quote.Time);
            this.PushMessage(q);
        }

        /// <summary>
        /// Pushes a trade tick after forcing its timestamp above the last one pushed for that
        /// contract. Example: with 1000 cached, an incoming 1000 or 999 becomes 1001, while 1005
        /// stays 1005. Side 0 marks a buyer aggressor, and any other value a seller.
        /// </summary>
        private void Client_OnNewLast(ProjectXContract symbol, ProjectXLastItem last)
        {
            // prepair unique ticks vaules for last to mix with Quote/Bars
            long ticks = last.Time.Ticks;
            if (this.lastTimeCache.TryGetValue(symbol.Id, out var existTicks))
            {
                // set new 'unique' last timestamp to avoid equesl ticks
                if (existTicks >= ticks)
                {
                    ticks = existTicks + 1;
                }
            }
            this.lastTimeCache[symbol.Id] = ticks;

            var l = new Last(symbol.Id, last.Price, last.Size, new DateTime(ticks, DateTimeKind.Utc))
            {
                AggressorFlag = last.Side == 0 ? AggressorFlag.Buy : AggressorFlag.Sell,
            };
            this.PushMessage(l);
        }

        /// <summary>
        /// Copies only the fields that are present, leaving the absent ones at their defaults.
        /// ChangePercent is scaled by 100, so 0.015 becomes 1.5.
        /// </summary>
        private void Client_OnNewDayBar(ProjectXContract contract, ProjectXDayBarItem dayBarItem)
        {
            var q = new DayBar(contract.Id, dayBarItem.Time);
            if (dayBarItem.Open != null)
                q.Open = (double)dayBarItem.Open;
            if (dayBarItem.High != null)
                q.High = (double)dayBarItem.High;
            if (dayBarItem.Low != null)
                q.Low = (double)dayBarItem.Low;
            if (dayBarItem.Change != null)
                q.Change = (double)dayBarItem.Change;
            if (dayBarItem.ChangePercent != null)
                q.ChangePercentage = (double)dayBarItem.ChangePercent * 100;
            if (dayBarItem.Volume != null)
                q.Volume = (double)dayBarItem.Volume;

            this.PushMessage(q);
        }
        /// <summary>
        /// Sends the full book as one DOM quote stamped with the local UTC time, while each level
        /// keeps its own time.
        /// </summary>
        private void Client_OnNewOrderBookSnapshot(ProjectXContract contract, ProjectXOrderBook book)
        {
            var q = new DOMQuote(contract.Id, DateTime.UtcNow);
            foreach (var askItem in book.Asks)
            {
                q.Asks.Add(this.CreateLevel2Item(QuotePriceType.Ask, contract.Id, askItem, askItem.Time));
            }
            foreach (var bidItem in book.Bids)
            {
                q.Bids.Add(this.CreateLevel2Item(QuotePriceType.Bid, contract.Id, bidItem, bidItem.Time));
            }
            this.PushMessage(q);
        }

        /// <summary>
        /// Incremental changes go out as separate Level2 quotes, one for each level, asks before
        /// bids.
        /// </summary>
        private void Client_OnNewOrderBookUpdate(ProjectXContract contract, ProjectXOrderBook book)
        {
            foreach (var askItem in book.Asks)
            {
                this.PushMessage(this.CreateLevel2Item(QuotePriceType.Ask, contract.Id, askItem, askItem.Time));
            }
            foreach (var bidItem in book.Bids)
            {
                this.PushMessage(this.CreateLevel2Item(QuotePriceType.Bid, contract.Id, bidItem, bidItem.Time));
            }
        }

        /// <summary>
        /// A visible account is cached and subscribed once, when first seen, and pushed on every
        /// update so that its balance refreshes. A hidden account that is cached raises the
        /// account-deleted flag, which makes the next Ping report a disconnect. A hidden account
        /// that is not cached is ignored.
        /// </summary>
        private void Client_OnAccountsUpdated(ProjectXAccount account)
        {
            if (account.IsVisible)
            {
                if (!this.accountsCache.ContainsKey(account.Id.ToString()))
                {
                    this.accountsCache.Add(account.Id.ToString(), account);
                    this.client.SubscribeUserData(account.Id);
                }

                this.PushMessage(this.CreateAccountMessage(account));
            }
            else if (this.accountsCache.ContainsKey(account.Id.ToString()))
                this.Client_OnAccountDeleted();
        }

        /// <summary>
        /// Turns an order status into platform messages and keeps ordersCache current. Open inserts
        /// or replaces the cache entry and pushes the open order; Cancelled and Filled remove the
        /// entry and push a close. Each of these three cases also pushes a history entry, and any
        /// other status pushes nothing and leaves the cache alone. Messages go out in the order
        /// open, close, history.
        /// </summary>
        private void Client_OnOrdersUpdated(ProjectXOrder order)
        {
            MessageOrderHistory historyMessage = null;
            MessageOpenOrder openOrderMessage = null;
            MessageCloseOrder closeOrderMessage = null;

            switch (order.Status)
            {
                case ProjectXOrderStatus.Open:
                    openOrderMessage = this.CreateOpenOrderMessage(order);
                    historyMessage = this.CreateOrderHistoryMessage(openOrderMessage, order);
                    this.ordersCache[order.Id.ToString()] = order;
                    break;
                case ProjectXOrderStatus.Cancelled:       
                    closeOrderMessage = new MessageCloseOrder() { OrderId = order.Id.ToString() };
                    historyMessage = this.CreateOrderHistoryMessage(this.CreateOpenOrderMessage(order), order);
                    this.ordersCache.Remove(order.Id.ToString());
                    break;
                case ProjectXOrderStatus.Filled:
                    historyMessage = this.CreateOrderHistoryMessage(this.CreateOpenOrderMessage(order), order);
                    closeOrderMessage = new MessageCloseOrder() { OrderId = order.Id.ToString() };
                    this.ordersCache.Remove(order.Id.ToString());
                    break;
            }

            if (openOrderMessage != null)
            {
                this.PushMessage(openOrderMessage);
            }
                
            if (closeOrderMessage != null)
            {
                this.PushMessage(closeOrderMessage);
            }

            if (historyMessage != null)
            {
                this.PushMessage(historyMessage);
            }
        }

        /// <summary>
        /// Under positionsSynchronizeLocker, an open update inserts or replaces the cached position
        /// and pushes it. A close pushes its message, before removing the entry, only when the id
        /// is cached, so a repeated close or one for an unknown id pushes nothing.
        /// </summary>
        private void Client_OnPositionsUpdated(ProjectXPosition position, bool isClosed)
        {
            lock (this.positionsSynchronizeLocker)
            {
                if (isClosed)
                {
                    if (this.positionsCache.ContainsKey(position.Id.ToString()))
                    {
                        this.PushMessage(new MessageClosePosition() { PositionId = position.Id.ToString() });
                        this.positionsCache.Remove(position.Id.ToString());
                    }
                }
                else
                {
                    this.positionsCache[position.Id.ToString()] = position;
                    this.PushMessage(this.CreatePositionMessage(position));
                }
            }
        }

        private void Client_OnTradesUpdated(ProjectXTrade trade)
        {
            this.PushMessage(this.CreateTradeMessage(trade));
        }

        /// <summary>
        /// Fetches the open positions of every cached account outside the lock. Then, under the
        /// lock, it adds positions the broker reports but the cache lacks, and closes cached
        /// positions the broker no longer reports. Positions present on both sides are not
        /// refreshed. Any account error throws and ends the pass before the lock is taken, leaving
        /// the cache unchanged, and the exception is only logged.
        /// </summary>
        private void PositionsSynchronizeTimerTick(object state)
        {
            try
            {
                List<ProjectXPosition> positions = new List<ProjectXPosition>();
                foreach (var account in this.accountsCache.Values)
                {
                    var accPositions = this.client.GetOpenPositions(account.Id, CancellationToken.None, out var error);
                    if (!string.IsNullOrEmpty(error))
                        throw new Exception(error);

                    positions.AddRange(accPositions);
                }

                lock (this.positionsSynchronizeLocker)
                {
                    // on client not exist, on broker exist
                    foreach (var broker in positions)
                    {
                        if (!this.positionsCache.ContainsKey(broker.Id.ToString()))
                        {
                            // Calls the position handler, which takes the same lock again; a C#
                            // lock is reentrant for the thread holding it, so this call does not
                            // block.
                            this.Client_OnPositionsUpdated(broker, false);
                        }
                    }

                    // on client exist, on broker not exist
                    foreach (var position in this.positionsCache.Values.ToList())
                    {
                        // Presence is decided by position id alone.
                        if (!positions.Any(p => p.Id == position.Id))
                        {
                            this.Client_OnPositionsUpdated(position, true);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log($"Error occurred while synchronizing positions information ({ex.Message})");
            }
        }

        /// <summary>
        /// Only records the state under lockObject; Ping acts on it at its next call.
        /// </summary>
        private void Client_OnShutdownSignal()
        {
            lock (this.lockObject)
            {
                this.needRecconect = true;
            }
        }

        /// <summary>
        /// Sets the flag that makes Ping stop reconnection attempts.
        /// </summary>
        private void Client_OnUserDisconnect()
        {
            lock (this.lockObject)
            {
                this.needDisconnect = true;
            }
        }

        /// <summary>
        /// Raised from the account-update handler when a cached account turns hidden.
        /// </summary>
        private void Client_OnAccountDeleted()
        {
            lock (this.lockObject)
            {
                needDisconnectBecauseAccountDeleted = true;
            }
        }

        #endregion

        #region Message creation functions

        /// <summary>
        /// Builds an account message whose balance is in USD and which carries one additional-info
        /// row with the account's CanTrade value.
        /// </summary>
        private MessageAccount CreateAccountMessage(ProjectXAccount account)
        {
            return new MessageAccount
            {
                AccountName = account.Name,
                AccountId = account.Id.ToString(),
                Balance = account.Balance,
                AssetId = "USD",
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
                {
                    new AdditionalInfoItem()
                    {
                        GroupInfo = "Trading info",
                        Id = "can_trade",
                        NameKey = "Can trade",
                        ToolTipKey = "Can trade",
                        DataType = ComparingType.String,
                        FormatingType = AdditionalInfoItemFormatingType.NotFormated,
                        Value = account.CanTrade,
                        SortIndex = 100
                    }
                }
            };
        }

        /// <summary>
        /// Maps a contract to a futures symbol with a single tick-size and tick-value pair,
        /// one-contract lots and one-way netting. The expiration comes from the last two characters
        /// of the name and falls back to the default when parsing fails. Realtime change, tick and
        /// volume calculation are switched off. Being virtual, derived vendors can override this
        /// mapping.
        /// </summary>
        protected virtual MessageSymbol CreateSymbolMessage(ProjectXContract contract)
        {
            return new MessageSymbol(contract.Id)
            {
                Name = contract.Name,
                Description = contract.Description,
                VariableTickList = new List<VariableTick>() { new VariableTick(contract.TickSize, contract.TickValue, null) }, 
                QuotingCurrencyAssetID = "USD",
                HistoryType = HistoryType.Last,
                LotSize = 1,
                SymbolType = SymbolType.Futures,
                QuotingType = SymbolQuotingType.PerContract,
                ExpirationDate = this.TryParseExpirationDate(contract.Name, out var expDate) ? expDate : default,
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeTicks = false,
                AllowCalculateRealtimeVolume = false,
                AllowAbbreviatePriceByTickSize = false,
                Root = this.GenerateRoot(contract.Name),
                ExchangeId = "CME",
                NettingType = NettingType.OneWay,
                FutureContractType = FutureContractType.Cash,
                AvailableFutures = AvailableDerivatives.Custom,
                AvailableOptions = AvailableDerivatives.Custom,
            };
        }

        /// <summary>
        /// Long maps to Buy and any other position type to Sell; the average price becomes the open
        /// price.
        /// </summary>
        private MessageOpenPosition CreatePositionMessage(ProjectXPosition position)
        {
            return new MessageOpenPosition(position.ContractId)
            {
                PositionId = position.Id.ToString(),
                AccountId = position.AccountId.ToString(),
                OpenTime = position.Time,
                Side = position.PositionType == ProjectXPositionType.Long ? Side.Buy : Side.Sell,
                Quantity = position.Size,
                OpenPrice = position.AveragePrice
            };
        }

        /// <summary>
        /// A missing fill volume or price becomes 0, and the time in force is set to Day.
        /// </summary>
        private MessageOpenOrder CreateOpenOrderMessage(ProjectXOrder order)
        {
            return new MessageOpenOrder(order.ContractId)
            {
                AccountId = order.AccountId.ToString(),
                OrderId = order.Id.ToString(),
                Status = order.Status.GetOrderStatus(),
                OrderTypeId = order.OrderType.GetOrderTypeId(),
                Side = order.Side == 0 ? Side.Buy : Side.Sell,
                TotalQuantity = order.Size,
                FilledQuantity = order.FillVolume ?? 0,
                LastUpdateTime = order.UpdateTime,
                Price = order.LimitPrice ?? 0,
                TriggerPrice = order.StopPrice ?? 0,
                OriginalStatus = order.Status.ToString(),
                TimeInForce = TimeInForce.Day
            };
        }

        /// <summary>
        /// Wraps the open-order message as history and copies its status across.
        /// </summary>
        private MessageOrderHistory CreateOrderHistoryMessage(MessageOpenOrder message, ProjectXOrder order)
        {
            return new MessageOrderHistory(message) { Status = message.Status };
        }

        /// <summary>
        /// Gross PnL is NaN when the trade has no PNL. Net PnL is PNL minus the fee, or just the
        /// negated fee when PNL is missing. Example: PNL 50 with fee 2 gives net 48; no PNL with
        /// fee 2 gives gross NaN and net -2.
        /// </summary>
        private MessageTrade CreateTradeMessage(ProjectXTrade trade)
        {
            return new MessageTrade()
            {
                AccountId = trade.AccountId.ToString(),
                SymbolId = trade.ContractId,
                TradeId = trade.Id.ToString(),
                OrderId = trade.OrderId.ToString(),
                Price = trade.Price,
                Side = trade.Side == 0 ? Side.Buy : Side.Sell,
                Quantity = trade.Size,
                DateTime = trade.Time,
                Fee = new PnLItem() { AssetID = "USD", Value = trade.Fee },
                GrossPnl = new PnLItem() { AssetID = "USD", Value = trade.PNL ?? double.NaN },
                NetPnl = new PnLItem() { AssetID = "USD", Value = trade.PNL.HasValue ? trade.PNL.Value - trade.Fee : -trade.Fee }
            };
        }


        /// <summary>
        /// Drops the last two characters, the month code and the year digit that
        /// TryParseExpirationDate reads, so NQH6 gives NQ. A name shorter than two characters makes
        /// Remove throw.
        /// </summary>
        private string GenerateRoot(string contractName)
        {
            return contractName.Remove(contractName.Length - 2);
        }

        /// <summary>
        /// A size of 0 marks the level as closed.
        /// </summary>
        private Level2Quote CreateLevel2Item(QuotePriceType priceType, string symbolId, ProjectXOrderBookItem bookItem, DateTime time)
        {
            return new Level2Quote(priceType, symbolId, bookItem.Price.ToString(), bookItem.Price, bookItem.Size, time)
            {
                Closed = bookItem.Size == 0
            };
        }

        /// <summary>
        /// Reads the year digit from the last character and the month code from the character
        /// before it, and returns the third Friday of that month at midnight UTC. Any failure, such
        /// as an unknown month code, is logged and returns false with expiration left at default.
        /// </summary>
        private bool TryParseExpirationDate(string name, out DateTime expiration)
        {
            expiration = default;
            try
            {
                // generate full year from last digit
                var year = (int)char.GetNumericValue(name, name.Length - 1);
                var currentYear = Core.Instance.TimeUtils.DateTimeUtcNow.Year;
                // Places the digit in the current decade: when the current year ends in 4, digit 6
                // gives a year two later and digit 1 a year three earlier.
                year = currentYear - (currentYear % 10) + year;

                var month = GetMonthByCode(name[name.Length - 2]);
                var day = GetThirdFridayOfMonth(year, month);

                expiration = new DateTime(year, month, day, 0, 0, 0, DateTimeKind.Utc);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                return false;
            }

            return true;
        }

        private int GetMonthByCode(char code)
        {
            // Standard futures month letters; any other character throws, and
            // TryParseExpirationDate catches the exception.
            return code switch
            {
                'F' => 1,
                'G' => 2,
                'H' => 3,
                'J' => 4,
                'K' => 5,
                'M' => 6,
                'N' => 7,
                'Q' => 8,
                'U' => 9,
                'V' => 10,
                'X' => 11,
                'Z' => 12,
                _ => throw new ArgumentOutOfRangeException($"Futures delivery month code '{code}' is not valid"),
            };
        }

        /// <summary>
        /// Counts the days from the 1st of the month to its first Friday, adding 7 when the count
        /// is negative, then adds two weeks. Example: a month starting on Wednesday gives diff 2
        /// and day 1 + 2 + 14 = 17, and one starting on Saturday gives -1, then 6, and day 21.
        /// </summary>
        private int GetThirdFridayOfMonth(int year, int month)
        {
            var dt = new DateTime(year, month, 1);
            var diff = 5 - (int)dt.DayOfWeek;
            if (diff < 0)
                diff += 7;

            return dt.AddDays(diff + 14).Day;
        }

        #endregion
    }
}
