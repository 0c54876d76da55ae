/*
 * Adapts a remote futures-trading client to the platform's Vendor contract. Connect checks the
 * settings, builds the client and caches the server's exchanges. OnConnected then attaches client
 * callbacks that turn streamed quotes, depth, trades, orders, positions and account summaries into
 * platform messages through PushMessage. Symbols pass through caches: searches fill _symbols, and
 * GetNonFixedSymbol resolves full symbols into _symbolsByProtoID, which history, subscription and
 * trading calls need. PlaceOrder blocks on a ResponseWaiter kept in _protoOrders until
 * OnOrderResponse sees the matching tag, while modify, cancel and close send and return at once.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ActivationType = T4Proto.V1.Common.ActivationType;
using BuySell = T4Proto.V1.Common.BuySell;
using PriceType = T4Proto.V1.Common.PriceType;
using MarketDepth = T4Proto.V1.Market.MarketDepth;
using MarketDepthTrade = T4Proto.V1.Market.MarketDepthTrade;
using OrderPull = T4Proto.V1.Orderrouting.OrderPull;
using OrderRevise = T4Proto.V1.Orderrouting.OrderRevise;
using OrderSubmit = T4Proto.V1.Orderrouting.OrderSubmit;

namespace LorneRix;

public partial class LorneRix : Vendor
{
    /// <summary>
    /// Set by Connect. Every member that uses it, except Disconnect, dereferences it without a null
    /// check, so a successful Connect must come first.
    /// </summary>
    private ValvatixClient? _valvatixClient;
    /// <summary>
    /// Holds the exchanges the server reports during Connect, keyed by exchange Id. GetExchanges
    /// lists them, and GetSymbols uses them to skip preset exchanges the account cannot see.
    /// Connect adds with TryAdd, so the first entry for a repeated Id is kept, also across
    /// reconnects.
    /// </summary>
    private readonly Dictionary<string, ValvatixExchange> _exchanges;
    /// <summary>
    /// Holds raw search hits from SearchSymbols and GetFutureContracts, keyed by the platform
    /// symbol Id. GetNonFixedSymbol takes an entry's exchange, contract and market IDs to fetch the
    /// full symbol. An entry is added once and never replaced.
    /// </summary>
    private readonly Dictionary<string, ValvatixSearchSymbol> _symbols;
    /// <summary>
    /// Holds fully resolved symbols, keyed by the Id the server returned. LoadHistory, PlaceOrder,
    /// ModifyOrder, CancelOrder, ClosePosition and both subscribe methods give up on any symbol
    /// missing here, so GetNonFixedSymbol must have resolved it first.
    /// </summary>
    private readonly Dictionary<string, ValvatixSymbol> _symbolsByProtoID;
    /// <summary>
    /// Holds the same resolved symbols keyed by market ID. GetNonFixedSymbol writes it together
    /// with _symbolsByProtoID.
    /// </summary>
    private readonly Dictionary<string, ValvatixSymbol> _symbolsByMarketID;
    /// <summary>
    /// Tracks pending placements. PlaceOrder registers a waiter and blocks on it, while
    /// OnOrderResponse, called back by the client, completes it. A concurrent dictionary lets both
    /// sides read and write it at the same time.
    /// </summary>
    private readonly ConcurrentDictionary<string, TradingPlatform.BusinessLayer.Integration.ResponseWaiter<string>> _protoOrders;
    /// <summary>
    /// Set in Connect from the selected mode. It chooses the demo or live environment and controls
    /// whether GetRules adds the licence rule.
    /// </summary>
    private bool _isDemo;
    /// <summary>
    /// Sets how long PlaceOrder waits, in seconds, for the server to echo its tag before it reports
    /// no response.
    /// </summary>
    private const int _timeoutSeconds = 30;
    /// <summary>
    /// Starts true and is overwritten in Connect only when the advanced setting holds a bool. When
    /// it is false, GetSymbols returns an empty list.
    /// </summary>
    private bool _isSubscribeSymbols;

    /// <summary>
    /// Runs once before the type is first used. It loads the core platform assembly and this
    /// vendor's assembly by file location, then checks that the two are compatible.
    /// </summary>
    static LorneRix()
    {
        AssemblyHelper.LoadAssembly(typeof(Core).Assembly.Location);
        AssemblyHelper.LoadAssembly(typeof(LorneRix).Assembly.Location);
        AssemblyCompatibilityChecker.AreAssembliesCompatible(typeof(Core).Assembly, typeof(LorneRix).Assembly);
    }

    public LorneRix()
    {
        // Four symbol and exchange caches start empty. Connect and the symbol lookups fill them,
        // and nothing in the constructor touches the client.
        _exchanges = new Dictionary<string, ValvatixExchange>();
        _symbols = new Dictionary<string, ValvatixSearchSymbol>();
        _symbolsByProtoID = new Dictionary<string, ValvatixSymbol>();
        _symbolsByMarketID = new Dictionary<string, ValvatixSymbol>();
        // The waiter map starts empty. Entries exist only while a PlaceOrder call is in flight.
        _protoOrders = new ConcurrentDictionary<string, ResponseWaiter<string>>();
        _isSubscribeSymbols = true;
    }

    /// <summary>
    /// Describes the vendor to the platform: one enabled default connection and a settings form.
    /// Connect reads these items back by the same group names, "server" and "advanced", and the
    /// same keys, so renaming one side breaks the other. Demo is preselected. Prefix, username and
    /// password start empty, and Connect rejects them if they stay that way.
    /// </summary>
    public static VendorMetaData GetVendorMetaData() => new()
    {
        VendorName = LorneRix.VendorName,
        GetDefaultConnections = () => new List<ConnectionInfo>
        {
            Vendor.CreateDefaultConnectionInfo(
                typeof(LorneRix).Assembly,
                LorneRix.VendorName, LorneRix.VendorName, LorneRix.VendorIconPath, LorneRix.VendorName,
                true,
                ConnectionState.Enabled)
        },
        GetConnectionParameters = () =>
        {
            // The radio values are the Vendor mode constants. Connect compares the selected
            // value's text with CONNECTION_DEMO to pick the environment.
            var demoItem = new SelectItem("Demo", Vendor.CONNECTION_DEMO);
            var realItem = new SelectItem("Real", Vendor.CONNECTION_REAL);

            // The server group holds the mode and the three credentials. The advanced group holds
            // the preload switch, which defaults to on.
            return new List<SettingItem>
            {
                new SettingItemGroup("server", new List<SettingItem>
                {
                    new SettingItemRadioLocalized(Vendor.CONNECTION, demoItem, new List<SelectItem> { demoItem, realItem }),
                    new SettingItemString(LorneRix.PropertyPrefix, string.Empty) { Text = loc.key(LorneRix.PropertyPrefix) },
                    new SettingItemString(LorneRix.PropertyUserName, string.Empty) { Text = loc.key(LorneRix.PropertyUserName) },
                    new SettingItemPassword(LorneRix.PropertyPassword, new PasswordHolder(string.Empty, true, string.Empty)) { Text = loc.key(LorneRix.PropertyPassword) }
                }),
                new SettingItemGroup("advanced", new List<SettingItem>
                {
                    new SettingItemBoolean("isSubscribeSymbols", true) { Text = loc._("Subscribe to symbols") }
                })
            };
        }
    };


    /// <summary>
    /// Checks the network, then mode, prefix, username and password, in that order. The first
    /// failure returns a failed result before any client is built. With valid settings it creates a
    /// client, tests the connection and caches the server's exchanges. Error text from the test or
    /// from the exchange call becomes the failure message.
    /// </summary>
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        // Checked before any settings are read, so an offline machine fails at once without
        // building a client.
        if (!NetworkInterface.GetIsNetworkAvailable())
            return ConnectionResult.CreateFail(loc._("Network is not available"));

        var connectionSettings = connectRequestParameters.ConnectionSettings;

        // The credentials start empty, so a missing settings item falls through to the emptiness
        // checks below rather than failing on null.
        var prefix = string.Empty;
        var username = string.Empty;
        var password = string.Empty;

        // 0 - Mode
        var zalvimexEnvItem = connectRequestParameters.ConnectionSettings.GetItemByPath("server", Vendor.CONNECTION);
        // A missing mode, or one whose value is not a SelectItem, stops the connection here. The
        // pattern variable envItem is used again later to choose demo or live.
        if (zalvimexEnvItem?.Value is not SelectItem envItem)
            return ConnectionResult.CreateFail(loc._("Unexpected server message received"));

        // 1 - Prefix
        var prefixItem = connectionSettings.GetItemByPath("server", LorneRix.PropertyPrefix);
        // A null item or a null value leaves prefix empty, and the next check rejects it.
        if (prefixItem?.Value is not null)
            prefix = prefixItem.Value.ToString();

        if (string.IsNullOrEmpty(prefix))
            return ConnectionResult.CreateFail(loc._("Empty prefix is not allowed"));

        // 2 - Username
        var userNameItem = connectionSettings.GetItemByPath("server", LorneRix.PropertyUserName);
        // The same pattern as prefix: a username that is absent or whose text is empty fails the
        // connection.
        if (userNameItem?.Value is not null)
            username = userNameItem.Value.ToString();
        if (string.IsNullOrEmpty(username))
            return ConnectionResult.CreateFail(loc._("Empty username is not allowed"));

        // 3 - Password
        var pwdItem = connectionSettings.GetItemByPath("server", LorneRix.PropertyPassword);
        // The stored value is cast to PasswordHolder. A holder whose Password is null leaves
        // password null, which the emptiness check then rejects.
        if (pwdItem?.Value is not null)
            password = ((PasswordHolder)pwdItem.Value)?.Password?.ToString();
        if (string.IsNullOrEmpty(password))
            return ConnectionResult.CreateFail(loc._("Empty password is not allowed"));

        // This setting is optional. If the item is missing or not a bool, the value from the
        // constructor or an earlier Connect is kept.
        var settingIsSubscribeSymbols = connectRequestParameters.ConnectionSettings.GetItemByPath("advanced", "isSubscribeSymbols");
        if (settingIsSubscribeSymbols?.Value is bool isSubscribeSymbols)
            _isSubscribeSymbols = isSubscribeSymbols;

        // Compares text, so any selection other than the demo constant, including Real, connects
        // to the live environment.
        _isDemo = envItem.Value.ToString() == Vendor.CONNECTION_DEMO;
        var environment = _isDemo ? ValvatixEnvironment.Demo() : ValvatixEnvironment.Live();

        // Create test
        _valvatixClient = new ValvatixClient(prefix, username, password, environment);

        // Exchanges are fetched only after a successful test. A failed test returns
        // connectionError as the failure message.
        if (_valvatixClient.TestConnection(connectRequestParameters.CancellationToken, out var connectionError))
        {
            // Exchanges
            var exchanges = _valvatixClient.GetExchanges(connectRequestParameters.CancellationToken, out var exchangesError);
            // A non-empty error aborts the connection even if some exchanges came back, and none
            // are cached in that case.
            if (!string.IsNullOrEmpty(exchangesError))
                return ConnectionResult.CreateFail(exchangesError);

            // Fill cache
            foreach (var exchange in exchanges)
                _exchanges.TryAdd(exchange.Id, exchange);
        }
        else
        {
            // Here the client has already been built, so _valvatixClient stays set after this
            // failure.
            return ConnectionResult.CreateFail(connectionError);
        }

        // On success the client is set and _exchanges holds every exchange returned this time.
        return ConnectionResult.CreateSuccess("Connected");
    }

    /// <summary>
    /// Attaches every client callback after Connect has succeeded, and each handler converts its
    /// payload and pushes platform messages. The list must stay matched with Disconnect. It
    /// dereferences the client without a null check.
    /// </summary>
    public override void OnConnected(CancellationToken token)
    {
        _valvatixClient.Subscribe(OnAccountSummary);
        _valvatixClient.Subscribe(OnPosition);
        _valvatixClient.Subscribe(OnOrderResponse);
        // GetLevel2Quotes and ProcessAddDOM both take (ValvatixSymbol, MarketDepth). The explicit
        // delegate types tell the client which depth stream each one serves.
        _valvatixClient.Subscribe(new ValvatixLevel2Handler(GetLevel2Quotes));
        _valvatixClient.Subscribe(ProcessAddTrade);
        _valvatixClient.Subscribe(ProcessAddQuote);
        _valvatixClient.Subscribe(new ValvatixDomHandler(ProcessAddDOM));
        _valvatixClient.Subscribe(ProcessAddSessionStatistics);
        _valvatixClient.Subscribe(OnTrade);
        // This call runs only after every handler is attached. Disconnect makes the matching
        // StopMarketDataNoChange call.
        _valvatixClient.OnMarketDataNoChange();
    }

    /// <summary>
    /// Detaches the handlers that OnConnected attached. A new delegate over the same method and
    /// instance is equal to the first under .NET delegate equality. A null client, as after a
    /// failed settings check, makes this do nothing.
    /// </summary>
    public override void Disconnect()
    {
        if (_valvatixClient != null)
        {
            _valvatixClient.Unsubscribe(OnAccountSummary);
            _valvatixClient.Unsubscribe(OnPosition);
            _valvatixClient.Unsubscribe(OnOrderResponse);
            _valvatixClient.Unsubscribe(new ValvatixLevel2Handler(GetLevel2Quotes));
            _valvatixClient.Unsubscribe(ProcessAddTrade);
            _valvatixClient.Unsubscribe(ProcessAddQuote);
            _valvatixClient.Unsubscribe(new ValvatixDomHandler(ProcessAddDOM));
            _valvatixClient.Unsubscribe(ProcessAddSessionStatistics);
            _valvatixClient.Unsubscribe(OnTrade);
            // Paired with OnMarketDataNoChange in OnConnected, and called after all handlers are
            // removed.
            _valvatixClient.StopMarketDataNoChange();
        }
    }

    /// <summary>
    /// Reports a failure when the client says it must disconnect. StopReconnecting is false, so the
    /// platform may reconnect. Otherwise it defers to the base Ping. The client must not be null
    /// here.
    /// </summary>
    public override PingResult Ping()
    {
        if (_valvatixClient.NeedToDisconnect)
            return new PingResult() { State = PingEnum.Failed, StopReconnecting = false };

        return base.Ping();
    }

    /// <summary>
    /// Declares which message kinds the connection supports: Value true enables a kind and false
    /// disables it. Quotes, DOM quotes and symbol state are off. Last trades, accounts, news, asset
    /// state, position closing, and open orders of Stop, Limit and TrailingStop type are on.
    /// </summary>
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        var rules = new List<MessageRule>();

        // Account messages
        rules.Add(new() { Name = BusinessLayerMessageType.Account.ToString(), Value = true });

        // General messages
        rules.Add(new() { Name = BusinessLayerMessageType.News.ToString(), Value = true });
        rules.Add(new() { Name = BusinessLayerMessageType.AssetState.ToString(), Value = true });
        rules.Add(new() { Name = BusinessLayerMessageType.SymbolState.ToString(), Value = false });

        // Quotes
        rules.Add(new() { Name = BusinessLayerMessageType.Quote.ToString(), Value = false });
        rules.Add(new() { Name = BusinessLayerMessageType.DOMQuote.ToString(), Value = false });
        rules.Add(new() { Name = BusinessLayerMessageType.Last.ToString(), Value = true });

        // Orders messages
        rules.Add(new() { Name = BusinessLayerMessageType.ClosePosition.ToString(), Value = true });

        // One OpenOrder rule is added per order type, so each type is enabled on its own.
        rules.Add(new() { Name = BusinessLayerMessageType.OpenOrder.ToString(), OrderTypeId = OrderType.Stop, Value = true });
        rules.Add(new() { Name = BusinessLayerMessageType.OpenOrder.ToString(), OrderTypeId = OrderType.Limit, Value = true });
        rules.Add(new() { Name = BusinessLayerMessageType.OpenOrder.ToString(), OrderTypeId = OrderType.TrailingStop, Value = true });

        // The licence rule is added only for demo connections, based on _isDemo from Connect.
        if (_isDemo)
        {
            rules.Add(new LicenceMessageRule()
            {
                Name = TradingPlatform.BusinessLayer.Integration.BusinessLayerMessageType.Licence.ToString(),
                Value = true
            });
        }

        return rules;
    }

    /// <summary>
    /// Converts each current account summary from the client with ProcessGetMessageAccount, the
    /// same conversion live OnAccountSummary updates use, then sorts by account name. An empty
    /// provider gives an empty list.
    /// </summary>
    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        var resultList = new List<MessageAccount>();

        // Get accounts
        var accountSummaries = _valvatixClient.AccountsProvider.GetAll();
        foreach (var accountSummary in accountSummaries)
        {
            resultList.Add(ProcessGetMessageAccount(accountSummary));
        }

        return resultList.OrderBy(a => a.AccountName).ToList();
    }

    /// <summary>
    /// Lets the platform ask for symbols one at a time through GetNonFixedSymbol instead of relying
    /// only on GetSymbols.
    /// </summary>
    public override bool AllowNonFixedList => true;


    /// <summary>
    /// Offers futures as the only symbol type.
    /// </summary>
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => new()
    {
        SymbolTypes = new[] { SymbolType.Futures },
    };

    /// <summary>
    /// A single asset serves as the quoting currency of every symbol and as the account and PnL
    /// asset, with a smallest step of 0.01.
    /// </summary>
    public override IList<MessageAsset> GetAssets(CancellationToken token) => new List<MessageAsset>
    {
        new MessageAsset
        {
            Id = LorneRix.AssetMarginId,
            Name = LorneRix.AssetMarginId,
            MinimumChange = 0.01
        }
    };

    /// <summary>
    /// Builds one exchange message per cached exchange, using the Id as both the Id and the display
    /// name. The result is empty until Connect has loaded exchanges.
    /// </summary>
    public override IList<MessageExchange> GetExchanges(CancellationToken token)
    {
        var exchanges = new List<MessageExchange>();

        foreach (var exchange in _exchanges.Values)
        {
            exchanges.Add(
                new MessageExchange
                {
                    Id = exchange.Id,
                    ExchangeName = exchange.Id
                });
        }

        return exchanges;
    }

    /// <summary>
    /// When preloading is on, resolves a fixed set of market IDs for the current month and the next
    /// two. A preset exchange is used only if Connect loaded it. Each exchange, market and month
    /// goes through AddSymbol and GetNonFixedSymbol, which also fill the symbol caches. With all
    /// eight preset exchanges present, 49 market IDs times 3 months give up to 147 lookups, and
    /// failed lookups are dropped.
    /// </summary>
    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        var symbols = new List<MessageSymbol>();

        if (_isSubscribeSymbols)
        {
            // Maps exchange ids to preset market IDs. A key must equal an exchange Id from the
            // server, or its whole entry is skipped.
            var exchange = new Dictionary<string, string[]>
            {
                { "CDE", new[] { "CDE-ALU", "CDE-COPPER", "CDE-ZINC", "CDE-LEAD", "CDE-NICKEL", "CDE-TIN" } },
                { "OTC-MKT", new[] { "JCI", "BTC" } },
                { "IDX", new[] { "JCI", "BTC", "ETH", "EUR", "GBP", "JPY", "AUD", "CAD", "CHF", "ILS", "BRL", "KRW", "HKD" } },
                { "SGX", new[] { "NIFTY50", "DOWJONES50", "FTSESTT", "NIKKEI225", "NIKKEI225-YEN", "KOSPI200" } },
                { "GLOBEX", new[] { "WTI-MAC", "BRENT-MAC", "NATGAS-MAC", "GASOIL-MAC", "HEATOIL-MAC", "GASOLINE-MAC", "FUELOIL-MAC" } },
                { "NYMEX", new[] { "WTI", "BRENT", "BRENT-MINI", "NATGAS", "NATGAS-MINI", "GASOIL", "GASOLINE" } },
                { "COMEX", new[] { "GOLD", "SILVER", "GOLD-MINI", "SILVER-MINI", "PLATINUM" } },
                { "CBOT", new[] { "CORN-MCH", "SOY-MCH", "WHEAT-MCH" } }
            };

            // The values i = 0, 1 and 2 give the current month and the next two. The date is read
            // again from the platform clock on each pass.
            for (var i = 0; i < 3; i++)
            {
                var settingDate = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
                // Only the month and year of the result are used. AddMonths may clamp the day near
                // a month's end, for example from day 31, but the month still advances by exactly
                // i.
                settingDate = settingDate.AddMonths(i);
                // Turns the month into the suffix that AddSymbol puts into the symbol id; see
                // GetStringMonthAndYear.
                var monthAndYear = GetStringMonthAndYear(settingDate);

                foreach (var exchangeSymbols in exchange)
                {
                    // Keeps presets for exchanges that the account reported during Connect.
                    if (_exchanges.ContainsKey(exchangeSymbols.Key))
                    {
                        foreach (var marketID in exchangeSymbols.Value)
                        {
                            // Each call may make a server request. Failures return null and add
                            // nothing to the list.
                            AddSymbol(exchangeSymbols.Key, marketID, monthAndYear, symbols);
                        }
                    }
                }
            }
        }

        // Returns an empty list when preloading is switched off.
        return symbols;
    }

    /// <summary>
    /// Queries the server once per requested exchange, converts each hit to a symbol info and
    /// caches the raw hit in _symbols for later GetNonFixedSymbol calls. An error on any exchange
    /// stops the loop and returns only the earlier exchanges' hits, without reporting the error.
    /// Results are sorted by expiration date. A hit whose expiry code cannot be parsed has the
    /// default date and sorts first.
    /// </summary>
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
    {
        var returnedSymbols = new List<MessageSymbolInfo>();

        // FilterName is dereferenced directly, and the server receives the key upper-cased
        // whatever the user typed.
        var searchKey = requestParameters.FilterName.ToUpper();
        foreach (var exchangeId in requestParameters.ExchangeIds)
        {
            // Each exchange is a separate request, so the number of requests equals the number of
            // exchange ids asked for.
            var symbols = _valvatixClient.GetSymbols(exchangeId, searchKey, requestParameters.CancellationToken, out var symbolsError);
            // On error the method returns the hits gathered so far instead of failing.
            if (!string.IsNullOrEmpty(symbolsError))
                return returnedSymbols;

            foreach (var symbol in symbols)
            {
                // Returned symbol
                MessageSymbolInfo returnedSymbol = new(symbol.Id)
                {
                    Name = symbol.MarketID,
                    Root = symbol.ContractID,
                    ExchangeId = symbol.ExchangeID,
                    SymbolType = ValvatixTypeConverters.ToDerivativeType(symbol.SymbolType),
                    Description = symbol.Description,
                    ExpirationDate = GetExpirationDate(symbol.ExpiryDateCode, out var expirationDate) ? expirationDate : default,
                    AvailableFutures = AvailableDerivatives.Custom,
                    AvailableOptions = AvailableDerivatives.Custom,
                    FutureContractType = IsContractFuture(symbol.Id) ? FutureContractType.Continuous : default
                };

                // Check cache
                if (!_symbols.ContainsKey(returnedSymbol.Id))
                    _symbols.Add(returnedSymbol.Id, symbol);

                returnedSymbols.Add(returnedSymbol);
            }
        }

        // OrderBy is stable, so symbols with the same expiration keep the server's order.
        return returnedSymbols.OrderBy(a => a.ExpirationDate).ToList();
    }

    /// <summary>
    /// Resolves an id in three steps: first the resolved cache, then a search hit in _symbols
    /// fetched by its exchange, contract and market IDs, and last a split of the id itself into
    /// three parts. A server error or a null symbol returns null and caches nothing. A fetched
    /// symbol is stored by Id and by market ID, then converted by ProcessGetMessageSymbolInfo.
    /// </summary>
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        if (!_symbolsByProtoID.TryGetValue(requestParameters.SymbolId, out var symbol))
        {
            // A hit from a search or a contract list carries its own IDs, so the id need not be
            // parsed.
            if (_symbols.TryGetValue(requestParameters.SymbolId, out var valvatixSymbol))
            {
                symbol = _valvatixClient.GetSymbol(valvatixSymbol.ExchangeID, valvatixSymbol.ContractID, valvatixSymbol.MarketID, requestParameters.CancellationToken, out var symbolError);
                if (!string.IsNullOrEmpty(symbolError) || symbol is null)
                    return null;
            }
            else
            {
                // An id that splits into fewer than three parts yields three empty strings, which
                // are still sent. A failed lookup then ends in null at the check below.
                var (exchange, marketID, currency) = GetStringPartsSymbolConvertToValvatixMarketID(requestParameters.SymbolId);

                symbol = _valvatixClient.GetSymbol(exchange, marketID, currency, requestParameters.CancellationToken, out var symbolError);
                if (!string.IsNullOrEmpty(symbolError) || symbol is null)
                    return null;
            }

            // Keyed by the Id the server returned. That Id is what trading, history and
            // subscription calls look up later.
            _symbolsByProtoID[symbol.Id] = symbol;
            _symbolsByMarketID[symbol.MarketID] = symbol;
        }

        // A cache hit skips the server and rebuilds the message from the stored symbol.
        return new MessageSymbol(ProcessGetMessageSymbolInfo(symbol));
    }

    /// <summary>
    /// Searches the given exchange with the root as the key and keeps only Future-type results.
    /// Each raw hit is cached in _symbols as SearchSymbols does. A server error returns an empty
    /// list. Output is sorted by expiration date, with unparsable expiries first.
    /// </summary>
    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
    {
        var returnedContracts = new List<MessageSymbolInfo>();

        var symbols = _valvatixClient.GetSymbols(requestParameters.ExchangeId, requestParameters.Root, requestParameters.CancellationToken, out var symbolsError);
        if (!string.IsNullOrEmpty(symbolsError))
            return returnedContracts;

        // Results of other types that match the root are dropped here.
        foreach (var symbol in symbols.Where(symbol => symbol.SymbolType == API.REST.Models.ValvatixSymbolType.Future))
        {
            MessageSymbolInfo returnedSymbol = new(symbol.Id)
            {
                Name = symbol.MarketID,
                Root = symbol.ContractID,
                ExchangeId = symbol.ExchangeID,
                SymbolType = ValvatixTypeConverters.ToDerivativeType(symbol.SymbolType),
                ExpirationDate = GetExpirationDate(symbol.ExpiryDateCode, out var expirationDate) ? expirationDate : default,
                Description = symbol.Description,
                FutureContractType = IsContractFuture(symbol.Id) ? FutureContractType.Continuous : default
            };

            // Check cache
            if (!_symbols.ContainsKey(returnedSymbol.Id))
                _symbols.Add(returnedSymbol.Id, symbol);

            returnedContracts.Add(returnedSymbol);
        }

        return returnedContracts.OrderBy(a => a.ExpirationDate).ToList();
    }

    /// <summary>
    /// Offers tick history and time bars, both built from Last prices, with fifteen time periods
    /// from one tick to one month. The downloading steps size each history request: one hour for
    /// ticks and seven days for minute data. BuildUncompletedBars lets the platform show the bar
    /// that is still forming.
    /// </summary>
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
        return new HistoryMetadata()
        {
            AllowedAggregations = new[] { HistoryAggregationTick.AGGREGATION_NAME, HistoryAggregationTime.AGGREGATION_NAME },
            AllowedPeriodsHistoryAggregationTime = new Period[] { Period.TICK1, Period.SECOND1, Period.MIN1, Period.MIN3, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR2, Period.HOUR4, Period.HOUR6, Period.HOUR12, Period.DAY1, Period.WEEK1, Period.MONTH1 },
            AllowedHistoryTypesHistoryAggregationTick = new HistoryType[] { HistoryType.Last },
            AllowedHistoryTypesHistoryAggregationTime = new HistoryType[] { HistoryType.Last },
            DownloadingStep_Tick = TimeSpan.FromHours(1),
            DownloadingStep_Minute = TimeSpan.FromDays(7),
            BuildUncompletedBars = true
        };
    }

    /// <summary>
    /// Returns nothing unless GetNonFixedSymbol has resolved the symbol. It converts the request
    /// window from UTC to CST, asks the server for trades or candles, and converts each returned
    /// time back to UTC. Ticks are kept only inside the inclusive window. Bars are trimmed only at
    /// the start. Server errors push a refuse deal ticket and give an empty list, as do
    /// aggregations other than tick and time.
    /// </summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        var historyItemCollection = new List<IHistoryItem>();

        // A null Symbol returns an empty list before any cache lookup.
        if (requestParameters.Symbol is null)
            return historyItemCollection;

        if (!_symbolsByProtoID.TryGetValue(requestParameters.SymbolId, out var symbol))
            return historyItemCollection;

        // Both bounds go to the server in CST. The original UTC bounds are kept for filtering
        // ticks.
        var fromTime = ValvatixTimeUtil.ConvertUTCtoCST(requestParameters.FromTime);
        var toTime = ValvatixTimeUtil.ConvertUTCtoCST(requestParameters.ToTime);

        switch (requestParameters.Aggregation)
        {
            // The switch matches on the aggregation object's runtime type.
            case HistoryAggregationTick:
                {
                    // Get trades
                    var valvatixTrades = _valvatixClient.GetTrades(symbol, fromTime, toTime, requestParameters.CancellationToken, out var tradesError);
                    // A trade error is shown to the user as a refused deal ticket rather than
                    // thrown.
                    if (!string.IsNullOrEmpty(tradesError))
                    {
                        // Show error ticket
                        PushMessage(TradingPlatform.BusinessLayer.Integration.MessageDealTicket.CreateRefuseDealTicket(tradesError));
                        return historyItemCollection;
                    }

                    // Convert to history items
                    foreach (var item in valvatixTrades)
                    {
                        // Converting back to UTC first lets the check use the caller's UTC bounds
                        // as they are.
                        var time = ValvatixTimeUtil.ConvertCSTtoUTC(item.time);
                        // Both ends are inclusive, so a trade stamped exactly at FromTime or
                        // ToTime is kept.
                        if ((time >= requestParameters.FromTime) && (time <= requestParameters.ToTime))
                        {
                            // Buy and Sell aggressor sides map directly, and any other value
                            // becomes NotSet. TicksLeft holds the UTC trade time.
                            var lastHistoryItem = new HistoryItemLast()
                            {
                                Price = ValvatixConverters.ToPrice(item.tradePrice)!.Value,
                                Volume = item.volume,
                                AggressorFlag = item.aggressorSide == ValvatixAggressorSide.Buy ? AggressorFlag.Buy : item.aggressorSide == ValvatixAggressorSide.Sell ? AggressorFlag.Sell : AggressorFlag.NotSet,
                                TicksLeft = time.Ticks
                            };

                            historyItemCollection.Add(lastHistoryItem);
                        }
                    }

                    return historyItemCollection;
                }
            // The requested aggregation is passed through, so the client picks the candle period
            // from it.
            case HistoryAggregationTime:
                {
                    // Get candles
                    var valvatixCandles = _valvatixClient.GetCandles(symbol, fromTime, toTime, requestParameters.Aggregation, requestParameters.CancellationToken, out var candlesError)?.ToArray();
                    // A null candle sequence counts as an error even with no error text. The deal
                    // ticket then carries whatever text there is.
                    if (!string.IsNullOrEmpty(candlesError) || (valvatixCandles is null))
                    {
                        // Show error ticket
                        PushMessage(TradingPlatform.BusinessLayer.Integration.MessageDealTicket.CreateRefuseDealTicket(candlesError));
                        return new List<IHistoryItem>();
                    }

                    // Convert to history items
                    foreach (var item in valvatixCandles)
                    {
                        // Drops candles before the start, comparing in CST. The end of the range
                        // is left to what the server returned.
                        if (item.time < fromTime)
                            continue;

                        // Each candle becomes one bar, with its time converted to UTC ticks and
                        // its four prices converted by ToPrice.
                        historyItemCollection.Add(new HistoryItemBar()
                        {
                            Close = ValvatixConverters.ToPrice(item.closePrice)!.Value,
                            Open = ValvatixConverters.ToPrice(item.openPrice)!.Value,
                            High = ValvatixConverters.ToPrice(item.highPrice)!.Value,
                            Low = ValvatixConverters.ToPrice(item.lowPrice)!.Value,
                            TicksLeft = ValvatixTimeUtil.ConvertCSTtoUTC(item.time).Ticks,
                            Volume = item.volume
                        });
                    }

                    return historyItemCollection;
                }
        }

        // other aggregations
        return new List<IHistoryItem>();
    }

    /// <summary>
    /// For a position the client knows, gross PnL is the server's unrealized value in the margin
    /// asset. With no PositionId, or an unknown one, the base calculation runs. No net PnL or fee
    /// is set.
    /// </summary>
    public override PnL CalculatePnL(PnLRequestParameters parameters)
    {
        if (string.IsNullOrEmpty(parameters.PositionId) || !_valvatixClient.PositionsProvider.TryGet(parameters.PositionId, out var protoPosition))
            return base.CalculatePnL(parameters);

        var pnLItem = new PnLItem()
        {
            AssetID = LorneRix.AssetMarginId,
            Value = protoPosition.UPL,
        };

        return new PnL
        {
            GrossPnL = pnLItem,
        };
    }

    /// <summary>
    /// Offers five order types, all good-till-cancel, with SL/TP measured as offsets. That
    /// measurement is why PlaceOrder and ModifyOrder treat TakeProfit.Price and StopLoss.Price as
    /// offsets and multiply them by TickSize.
    /// </summary>
    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
    {
        var orderTypes = new List<OrderType>();

        orderTypes.Add(new MarketOrderType(TimeInForce.GoodTillCancel)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset
        });

        orderTypes.Add(new LimitOrderType(TimeInForce.GoodTillCancel)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset
        });

        orderTypes.Add(new StopOrderType(TimeInForce.GoodTillCancel)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset
        });

        orderTypes.Add(new StopLimitOrderType(TimeInForce.GoodTillCancel)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset
        });

        orderTypes.Add(new TrailingStopOrderType(TimeInForce.GoodTillCancel)
        {
            SLTPPriceMeasurement = PriceMeasurement.Offset
        });

        return orderTypes;
    }

    /// <summary>
    /// Leaves out flat positions with quantity zero. This matches OnPosition, which turns a zero
    /// quantity into a close message.
    /// </summary>
    public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
    {
        var positions = new List<MessageOpenPosition>();

        foreach (var position in _valvatixClient.PositionsProvider.GetAll().Where(p => p.Quantity != 0))
        {
            positions.Add(ProcessGetMessageOpenPositionInfo(position));
        }

        return positions;
    }

    /// <summary>
    /// Lists only orders whose status is Opened. Filled, cancelled and other states are left out.
    /// </summary>
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
    {
        var returnedOrders = new List<MessageOpenOrder>();

        var orders = _valvatixClient.OrdersProvider.GetAll().Where(o => o.OrderStatus == OrderStatus.Opened);

        foreach (var order in orders)
        {
            returnedOrders.Add(ProcessGetMessageOpenOrderInfo(order));
        }

        return returnedOrders;
    }

    /// <summary>
    /// Builds a main order and optional take-profit and stop-loss legs, sends them in one call,
    /// then blocks until OnOrderResponse reports the server order id for its tag or the timeout
    /// passes. It returns an error for an unresolved symbol, an unsupported type, exactly one
    /// bracket leg, a send failure, no response within 30 seconds, or a response without an id. On
    /// success the result holds the server order id.
    /// </summary>
    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        // This generic error is the result when the symbol is not in the resolved cache.
        var result = TradingOperationResult.CreateError(parameters.RequestId, "Unexpected status received from server");

        if (!_symbolsByProtoID.TryGetValue(parameters.SymbolId, out var symbol))
            return result;

        // The first element is the main order, and any bracket legs follow it in the same array.
        var protoOrders = new List<OrderSubmit.Types.Order>();

        // 1. Build main order
        var timeType = ValvatixTypeConverters.ToTimeType(parameters.TimeInForce);
        // Buy is cast from 1 and Sell from -1 into the protocol enum. The bracket legs use the
        // opposite value.
        var buySell = (BuySell)(parameters.Side == Side.Buy ? 1 : -1);
        // UTC ticks serve both as the order tag the server echoes back and as the seed of the
        // response waiter.
        var parentTag = (DateTime.UtcNow.Ticks);
        // Volume truncates the quantity to int, so 2.7 becomes 2.
        var protoOrder = new OrderSubmit.Types.Order
        {
            BuySell = buySell,
            TimeType = timeType,
            Volume = (int)parameters.Quantity,
            Tag = parentTag.ToString()
        };
        // Reference price that enables brackets. It stays null for StopLimit and TrailingStop, so
        // those types never get TP/SL legs.
        double? protoOrderPrice = null;
        switch (parameters.OrderTypeId)
        {
            case OrderType.Market:
                protoOrder.PriceType = PriceType.Market;
                // A market order sends only its price type. The current ask for a buy, or the bid
                // for a sell, is recorded only so brackets can be built.
                protoOrderPrice = (parameters.Side == Side.Buy) ? parameters.Symbol.Ask : parameters.Symbol.Bid;
                break;

            case OrderType.Limit:
                protoOrder.PriceType = PriceType.Limit;
                // Prices are cast from double to decimal before ToProtoPrice converts them.
                protoOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.Price);
                protoOrderPrice = parameters.Price;
                break;

            case OrderType.Stop:
                protoOrder.PriceType = PriceType.StopMarket;
                // A stop order is sent as stop-market, with the trigger price as its stop.
                protoOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.TriggerPrice);
                protoOrderPrice = parameters.TriggerPrice;
                break;

            case OrderType.StopLimit:
                protoOrder.PriceType = PriceType.StopLimit;
                protoOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.TriggerPrice);
                // A stop-limit order carries both prices but sets no reference price.
                protoOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.Price);
                break;

            case OrderType.TrailingStop:
                protoOrder.PriceType = PriceType.StopMarket;
                // A trailing stop is sent as stop-market. The symbol works out its starting stop
                // from the ask with +TrailOffset for buys, or from the bid with -TrailOffset for
                // sells.
                var stopOrderPrice = (decimal)((parameters.Side == Side.Buy) ? parameters.Symbol.CalculatePrice(parameters.Symbol.Ask, parameters.TrailOffset) : parameters.Symbol.CalculatePrice(parameters.Symbol.Bid, -parameters.TrailOffset));
                protoOrder.StopPrice = ValvatixConverters.ToProtoPrice(stopOrderPrice);
                // The trail distance is TrailOffset times TickSize, so 4 ticks at 0.25 gives 1.0.
                protoOrder.TrailDistance = ValvatixConverters.ToProtoPrice((decimal)(parameters.TrailOffset * parameters.Symbol.TickSize));
                break;

            // Types other than the five handled return an error before anything is sent.
            default:
                return TradingOperationResult.CreateError(parameters.RequestId, "Unexpected OrderTypeId");
        }
        protoOrders.Add(protoOrder);

        // 2a. Build order for take profit
        // 2b. Build order for stop loss
        if (protoOrderPrice is not null)
        {
            // Both legs take the side opposite the main order and are good-till-cancel.
            var tpOrderType = (BuySell)((parameters.Side == Side.Buy) ? -1 : 1);
            var tpOrderTimeType = ValvatixTypeConverters.ToTimeType(TimeInForce.GoodTillCancel);

            if (parameters.TakeProfit is not null)
            {
                // Sends an offset, not an absolute price: TakeProfit.Price times TickSize. It is
                // positive when the leg sells, after a buy, and negative when it buys. A buy with
                // 10 ticks at 0.25 sends +2.5, and a sell sends -2.5.
                var tpOffset = tpOrderType == BuySell.Sell ? parameters.TakeProfit.Price * parameters.Symbol.TickSize : -parameters.TakeProfit.Price * parameters.Symbol.TickSize;
                var tpOrderPrice = (decimal)tpOffset;

                // The leg is a limit order with Volume 0 and ActivationType.Hold rather than a
                // size of its own.
                var tpOrder = new OrderSubmit.Types.Order
                {
                    BuySell = tpOrderType,
                    PriceType = PriceType.Limit,
                    TimeType = tpOrderTimeType,
                    Volume = 0,
                    LimitPrice = ValvatixConverters.ToProtoPrice(tpOrderPrice),
                    ActivationType = ActivationType.Hold
                };

                protoOrders.Add(tpOrder);
            }

            if (parameters.StopLoss is not null)
            {
                // The stop-loss sign mirrors the take-profit: negative when the leg sells, after a
                // buy, and positive when it buys. A buy with 8 ticks at 0.25 sends -2.0.
                var slOffset = tpOrderType == BuySell.Buy ? parameters.StopLoss.Price * parameters.Symbol.TickSize : -parameters.StopLoss.Price * parameters.Symbol.TickSize;
                var slOrderPrice = (decimal)slOffset;

                // The leg is a stop-market order, also with Volume 0 and ActivationType.Hold.
                var slOrder = new OrderSubmit.Types.Order
                {
                    BuySell = tpOrderType,
                    PriceType = PriceType.StopMarket,
                    TimeType = tpOrderTimeType,
                    Volume = 0,
                    StopPrice = ValvatixConverters.ToProtoPrice(slOrderPrice),
                    ActivationType = ActivationType.Hold
                };

                protoOrders.Add(slOrder);
            }
        }

        // With a reference price the list holds 1 order, with no legs, or 3, with both. A count of
        // 2 means only TP or only SL was given, and that is refused. Without a reference price the
        // count is 1 and passes.
        if (protoOrders.Count == 2)
            return TradingOperationResult.CreateError(parameters.RequestId, "Unexpected count of SL/TP");

        // The waiter is built from parentTag and registered under its RequestId text.
        // OnOrderResponse finds waiters by the response Tag, which is parentTag's text, so the two
        // must match for the wait to end.
        var responseWaiter = new ResponseWaiter<string>(parentTag);
        _protoOrders[responseWaiter.RequestId.ToString()] = responseWaiter;

        // 3
        _valvatixClient.PlaceOrder(symbol, parameters.AccountId, out var protoOrderError, protoOrders.ToArray());
        // When sending fails, the waiter is removed at once so a later response finds nothing to
        // complete.
        if (!string.IsNullOrEmpty(protoOrderError))
        {
            _protoOrders.TryRemove(responseWaiter.RequestId.ToString(), out _);
            return TradingOperationResult.CreateError(parameters.RequestId, "Sending error to order placement");
        }

        // 4
        var maxWaitTimeFinishTransaction = _timeoutSeconds;
        // Blocks the caller for up to 30 seconds, or until the request's token is cancelled.
        var isReturn = responseWaiter.WaitForResponse(TimeSpan.FromSeconds(maxWaitTimeFinishTransaction), parameters.CancellationToken);

        // The waiter is removed whatever the outcome. Responses that arrive later only update the
        // order lists.
        _protoOrders.TryRemove(responseWaiter.RequestId.ToString(), out _);
        if (!isReturn)
        {
            return TradingOperationResult.CreateError(parameters.RequestId, "No response from the server");
        }

        // A finished wait with no order id is reported as a sending error.
        if (responseWaiter.Response is null)
        {
            return TradingOperationResult.CreateError(parameters.RequestId, "Sending error to order placement");
        }

        // The order id that OnOrderResponse stored becomes the result.
        return TradingOperationResult.CreateSuccess(parameters.RequestId, responseWaiter.Response);
    }


    /// <summary>
    /// Revises an existing order's volume and prices. TP/SL can only be repeated, not changed. If
    /// either is given, the order must already have brackets, and each given offset times TickSize
    /// must equal the stored one in absolute value. Otherwise the error tells the user to cancel
    /// and place a new order. The revision is sent without waiting for confirmation, and success
    /// carries no order id.
    /// </summary>
    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        var result = TradingOperationResult.CreateError(parameters.RequestId, "Unexpected status received from server");

        if (!_symbolsByProtoID.TryGetValue(parameters.SymbolId, out var symbol))
            return result;

        // The order must be in the client's order list, whose stored prices and brackets drive the
        // checks below.
        if (!_valvatixClient.OrdersProvider.TryGet(parameters.OrderId, out var protoOrder))
            return result;

        // Not support SL or TP updating
        if ((parameters.TakeProfit is not null) || (parameters.StopLoss is not null))
        {
            // An order placed without brackets cannot gain them by a revision.
            if (!protoOrder.HasSlTp)
                return TradingOperationResult.CreateError(parameters.RequestId, "It is not allowed to change the TakeProfit or StopLoss for this order");

            if (parameters.TakeProfit is not null)
            {
                var orderTpOffset = parameters.TakeProfit.Price * parameters.Symbol.TickSize;
                // Offsets are compared by absolute value because the stored one carries a sign set
                // by side. A stored -2.5 matches a requested 10 ticks at 0.25.
                if (!protoOrder.TakeProfit.HasValue || Math.Abs(protoOrder.TakeProfit.Value) != Math.Abs(orderTpOffset))
                    return TradingOperationResult.CreateError(parameters.RequestId, "To change the offsets for TakeProfit or StopLoss order, cancel the order and place a new one");
            }

            if (parameters.StopLoss is not null)
            {
                var orderSlOffset = parameters.StopLoss.Price * parameters.Symbol.TickSize;
                if (!protoOrder.StopLoss.HasValue || Math.Abs(protoOrder.StopLoss.Value) != Math.Abs(orderSlOffset))
                    return TradingOperationResult.CreateError(parameters.RequestId, "To change the offsets for TakeProfit or StopLoss order, cancel the order and place a new one");
            }
        }

        // Build main order
        var protoModifiedOrder = new OrderRevise.Types.Revise
        {
            UniqueId = parameters.OrderId,
            Volume = protoOrder.TotalQuantity != parameters.Quantity ? (int)parameters.Quantity : (int)protoOrder.TotalQuantity
        };

        // The volume above comes out as the requested quantity in int either way. Each case sets
        // every price its type uses: the new value if it differs from the stored one, otherwise
        // the stored value. The else branch runs only when the stored price equals the requested
        // one, so .Value is not null there.
        switch (parameters.OrderTypeId)
        {
            case OrderType.Limit:
                {
                    if (protoOrder.LimitPrice != parameters.Price)
                        protoModifiedOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.Price);
                    else
                        protoModifiedOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)protoOrder.LimitPrice.Value);
                }
                break;

            case OrderType.Stop:
                {
                    // A stored null stop price is not equal to the requested trigger, so the new
                    // trigger is sent.
                    if (protoOrder.StopPrice != parameters.TriggerPrice)
                        protoModifiedOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.TriggerPrice);
                    else
                        protoModifiedOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)protoOrder.StopPrice.Value);
                }
                break;

            case OrderType.StopLimit:
                {
                    if (protoOrder.LimitPrice != parameters.Price)
                        protoModifiedOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.Price);
                    else
                        protoModifiedOrder.LimitPrice = ValvatixConverters.ToProtoPrice((decimal)protoOrder.LimitPrice.Value);

                    if (protoOrder.StopPrice != parameters.TriggerPrice)
                        protoModifiedOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)parameters.TriggerPrice);
                    else
                        protoModifiedOrder.StopPrice = ValvatixConverters.ToProtoPrice((decimal)protoOrder.StopPrice.Value);
                }
                break;

            case OrderType.TrailingStop:
                // A trailing stop gets a new starting stop from the current ask or bid, with the
                // sign of TrailOffset set by side. Stored prices are not compared.
                var stopOrderPrice = (decimal)((parameters.Side == Side.Buy) ? parameters.Symbol.CalculatePrice(parameters.Symbol.Ask, parameters.TrailOffset) : parameters.Symbol.CalculatePrice(parameters.Symbol.Bid, -parameters.TrailOffset));
                protoModifiedOrder.StopPrice = ValvatixConverters.ToProtoPrice(stopOrderPrice);
                // On a revision the trail goes into TrailPrice, set to TrailOffset times TickSize.
                protoModifiedOrder.TrailPrice = ValvatixConverters.ToProtoPrice((decimal)(parameters.TrailOffset * parameters.Symbol.TickSize));
                break;

            // Market orders and other types cannot be revised and return an error.
            default:
                return TradingOperationResult.CreateError(parameters.RequestId, "Unexpected OrderTypeId");
        }

        // The revise overload of PlaceOrder sends the change, and the server's error text is
        // appended to the failure message.
        _valvatixClient.PlaceOrder(symbol, parameters.AccountId, protoModifiedOrder, out var protoOrderError);
        if (!string.IsNullOrEmpty(protoOrderError))
            return TradingOperationResult.CreateError(parameters.RequestId, "Sending error to order placement: " + protoOrderError);

        return TradingOperationResult.CreateSuccess(parameters.RequestId, null);
    }


    /// <summary>
    /// Finds the order to learn its symbol and account, then sends a pull by the order id. If the
    /// order or its symbol is not known locally, it returns the generic error. Success comes back
    /// once the pull is sent.
    /// </summary>
    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        var unexpectedError = TradingOperationResult.CreateError(parameters.RequestId, "Unexpected status received from server");

        if (!_valvatixClient.OrdersProvider.TryGet(parameters.OrderId, out var protoOrder))
            return unexpectedError;

        // The symbol comes from the order itself, not from the request.
        if (!_symbolsByProtoID.TryGetValue(protoOrder.SymbolId, out var symbol))
            return unexpectedError;

        var protoCancel = new OrderPull.Types.Pull
        {
            UniqueId = parameters.OrderId
        };

        _valvatixClient.CancelOrder(symbol, protoOrder.AccountId, protoCancel, out var protoOrderError);
        if (!string.IsNullOrEmpty(protoOrderError))
            return TradingOperationResult.CreateError(parameters.RequestId, "Sending error to order placement");

        return TradingOperationResult.CreateSuccess(parameters.RequestId, null);
    }


    /// <summary>
    /// Sends one Flatten order, with no side or volume, for the position's symbol and account. It
    /// fails if the symbol was never resolved.
    /// </summary>
    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        if (!_symbolsByProtoID.TryGetValue(parameters.Position.Symbol.Id, out var symbol))
            return TradingOperationResult.CreateError(parameters.RequestId, "Position not found");

        var protoOrder = new OrderSubmit.Types.Order
        {
            PriceType = PriceType.Flatten
        };

        _valvatixClient.PlaceOrder(symbol, parameters.Position.Account.Id, out var protoOrderError, protoOrder);
        if (!string.IsNullOrEmpty(protoOrderError))
            return TradingOperationResult.CreateError(parameters.RequestId, "Sending error to order placement: " + protoOrderError);

        return TradingOperationResult.CreateSuccess(parameters.RequestId, null);
    }
    /// <summary>
    /// Lets the platform keep trade history in local storage.
    /// </summary>
    public override TradesHistoryMetadata GetTradesMetadata()
    {
        return new TradesHistoryMetadata() { AllowLocalStorage = true };
    }

    /// <summary>
    /// Subscribes only symbols in the resolved cache, and unknown ids are ignored without notice.
    /// The subscribe type is passed through to the client.
    /// </summary>
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!_symbolsByProtoID.TryGetValue(parameters.SymbolId, out var symbol))
            return;

        _valvatixClient.Subscribe(symbol, parameters.SubscribeType);
    }
    /// <summary>
    /// Unsubscribes the symbol as a whole, without passing a subscribe type.
    /// </summary>
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!_symbolsByProtoID.TryGetValue(parameters.SymbolId, out var symbol))
            return;

        _valvatixClient.Unsubscribe(symbol);
    }

    // Quotes
    private void ProcessAddTrade(ValvatixSymbol symbol, MarketDepthTrade trade, DateTime eventTime)
    {
        // Converts the price to decimal and then to double, stamps the Last with the event time
        // from the client, and maps AtBidOrOffer to the aggressor flag.
        var price = (double)ValvatixConverters.ToDecimal(trade.LastTradePrice).Value;
        var last = new Last(symbol.Id, price, trade.LastTradeVolume, eventTime)
        {
            AggressorFlag = ValvatixTypeConverters.ToAggressorFlag(trade.AtBidOrOffer)
        };
        PushMessage(last);
    }

    /// <summary>
    /// Passes bid, ask and both sizes straight from the client's price level, using the level's own
    /// time.
    /// </summary>
    private void ProcessAddQuote(ValvatixSymbol symbol, MarketDataPriceLevel quote)
    {
        var quotes = new Quote(symbol.Id, quote.Bid, quote.BidSize, quote.Ask, quote.AskSize, quote.Time);
        PushMessage(quotes);
    }

    /// <summary>
    /// Builds one depth snapshot. The protobuf timestamp is converted to UTC once and shared by
    /// every level. Offers become asks, bids stay bids, and the whole book goes out as a single
    /// DOMQuote.
    /// </summary>
    private void ProcessAddDOM(ValvatixSymbol symbol, MarketDepth dom)
    {
        var time = ValvatixTimeUtil.ProtobufTimestampToUTC(dom.Time);
        var depth = new DOMQuote(symbol.Id, time);

        foreach (var ask in dom.Offers)
        {
            depth.Asks.Add(ProcessGetQuoteLevel2(QuotePriceType.Ask, symbol.Id, ask, time));
        }
        foreach (var bid in dom.Bids)
        {
            depth.Bids.Add(ProcessGetQuoteLevel2(QuotePriceType.Bid, symbol.Id, bid, time));
        }

        PushMessage(depth);
    }

    // Get symbol quotes
    private void GetLevel2Quotes(ValvatixSymbol symbol, MarketDepth dom)
    {
        // Does the same conversion as ProcessAddDOM but pushes each level as its own Level2Quote
        // rather than a snapshot. OnConnected registers it as the level-2 handler, apart from the
        // DOM handler.
        var time = ValvatixTimeUtil.ProtobufTimestampToUTC(dom.Time);

        foreach (var ask in dom.Offers)
        {
            PushMessage(ProcessGetQuoteLevel2(QuotePriceType.Ask, symbol.Id, ask, time));
        }
        foreach (var bid in dom.Bids)
        {
            PushMessage(ProcessGetQuoteLevel2(QuotePriceType.Bid, symbol.Id, bid, time));
        }
    }

    /// <summary>
    /// Sets only the day-bar fields that the session data carries and leaves the rest unset.
    /// </summary>
    private void ProcessAddSessionStatistics(ValvatixSymbol symbol, MarketDataSessionStanding marketDataSessionStanding, DateTime eventTime)
    {
        DayBar dayBar = new(symbol.Id, eventTime);

        if (marketDataSessionStanding.High is not null)
            dayBar.High = marketDataSessionStanding.High.Value;

        if (marketDataSessionStanding.Low is not null)
            dayBar.Low = marketDataSessionStanding.Low.Value;

        if (marketDataSessionStanding.Open is not null)
            dayBar.Open = marketDataSessionStanding.Open.Value;

        if (marketDataSessionStanding.OpenInterest is not null)
            dayBar.OpenInterest = marketDataSessionStanding.OpenInterest.Value;

        // The server's settlement price is reported as the previous settlement price.
        if (marketDataSessionStanding.SettlementPrice is not null)
            dayBar.PrevSettlementPrice = marketDataSessionStanding.SettlementPrice.Value;

        PushMessage(dayBar);
    }

    // Account
    private void OnAccountSummary(ValvatixAccountSummary account)
    {
        // Live account updates use the same conversion as GetAccounts, so both give the same set
        // of fields.
        PushMessage(ProcessGetMessageAccount(account));
    }

    // Orders
    private void OnOrderResponse(ValvatixOrderResponse protoOrder)
    {
        // 1 - Check that we haven't waiting to protoOrder response
        if (_protoOrders.TryGetValue(protoOrder.Tag, out var responseWaiter))
        {
            // Setting the waiter releases a blocked PlaceOrder before any message is pushed. A tag
            // with no waiter, such as one that arrives after PlaceOrder removed it, skips this
            // step.
            responseWaiter.Response = protoOrder.OrderId;
            // Response is written before isFinish, so the id is already in place when the waiter
            // is marked done.
            responseWaiter.isFinish = true;
        }

        // 2 - Push order to TWP core
        MessageOrderHistory? messageOrderHistory = null;
        MessageOpenOrder? messageOpenOrder = null;
        MessageCloseOrder? messageCloseOrder = null;
        // Opened gives an open-order update and a history record. Filled and Cancelled close the
        // order and record history. Refused shows only a deal ticket with the order id.
        // Unspecified, and any status not listed, pushes nothing.
        switch (protoOrder.OrderStatus)
        {
            case OrderStatus.Opened:
                {
                    messageOpenOrder = ProcessGetMessageOpenOrderInfo(protoOrder);
                    messageOrderHistory = new MessageOrderHistory(messageOpenOrder);
                    break;
                }
            case OrderStatus.Filled:
                {
                    messageCloseOrder = new MessageCloseOrder()
                    {
                        OrderId = protoOrder.OrderId,
                    };
                    messageOrderHistory = new MessageOrderHistory(ProcessGetMessageOpenOrderInfo(protoOrder));
                    break;
                }
            case OrderStatus.Cancelled:
                {
                    messageCloseOrder = new MessageCloseOrder()
                    {
                        OrderId = protoOrder.OrderId,
                    };
                    messageOrderHistory = new MessageOrderHistory(ProcessGetMessageOpenOrderInfo(protoOrder));
                    break;
                }
            case OrderStatus.Refused:
                {
                    // A refusal does not close or update the order; it only tells the user.
                    var refuseDealTicket = MessageDealTicket.CreateRefuseDealTicket("Order Rejected", "OrderId " + protoOrder.OrderId);
                    PushMessage(refuseDealTicket);
                    break;
                }
            case OrderStatus.Unspecified:
                {
                    // just skip
                    break;
                }
        }

        // Messages go out in a fixed order: open, then close, then history.
        if (messageOpenOrder is not null)
            PushMessage(messageOpenOrder);

        if (messageCloseOrder is not null)
            PushMessage(messageCloseOrder);

        if (messageOrderHistory is not null)
            PushMessage(messageOrderHistory);
    }

    // Positions
    private void OnPosition(ValvatixPosition protoPosition)
    {
        // A zero quantity means the position is flat, so a close message is sent instead of an
        // update.
        if (protoPosition.Quantity == 0)
        {
            PushMessage(new MessageClosePosition { PositionId = protoPosition.PositionId });
            return;
        }

        PushMessage(ProcessGetMessageOpenPositionInfo(protoPosition));
    }

    /// <summary>
    /// Turns each trade into a platform trade; see ProcessGetMessageTrade.
    /// </summary>
    private void OnTrade(ValvatixTrade protoTrade)
    {
        PushMessage(ProcessGetMessageTrade(protoTrade));
    }

    // Get messages
    private MessageSymbol ProcessGetMessageSymbolInfo(ValvatixSymbol symbol)
    {
        // Ticks come from one VariableTick of MinPriceIncrement and TickValue for the whole price
        // range. Lot size is fixed at 1, and both the minimum lot and the lot step equal
        // VolumeIncrement. The symbol quotes in the single margin asset.
        var returnedSymbol = new MessageSymbol(symbol.Id)
        {
            Name = symbol.MarketID,
            ExchangeId = symbol.ExchangeID,
            Root = symbol.ContractID,
            Description = symbol.Description,
            QuotingCurrencyAssetID = LorneRix.AssetMarginId,
            SymbolType = ValvatixTypeConverters.ToDerivativeType(symbol.SymbolType),
            ExpirationDate = GetExpirationDate(symbol.ExpiryDateCode, out var expirationDate) ? expirationDate : default,
            LastTradingDate = symbol.LastTradingDate,
            QuotingType = SymbolQuotingType.Price,
            VariableTickList = new List<VariableTick>
            {
                new VariableTick(symbol.MinPriceIncrement, symbol.TickValue, null)
            },
            HistoryType = HistoryType.Last,
            LotSize = 1,
            MinLot = symbol.VolumeIncrement,
            LotStep = symbol.VolumeIncrement,
            SymbolAdditionalInfo = new()
        };

        // The regex on the Id decides whether the symbol is marked as a continuous contract.
        if (IsContractFuture(symbol.Id))
        {
            returnedSymbol.FutureContractType = FutureContractType.Continuous;
        }

        // Extra server fields go into the symbol's additional info under one group. SortIndex
        // orders them for display, and DataType tells the platform how to compare and format each
        // value.
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdLastUpdateTime,
            NameKey = LorneRix.AdditionalParameterIdLastUpdateTime,
            ToolTipKey = LorneRix.AdditionalParameterIdLastUpdateTime,
            DataType = ComparingType.UnixTime,
            Value = symbol.LastUpdateTime,
            SortIndex = 100
        });

        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDelistDate,
            NameKey = LorneRix.AdditionalParameterIdDelistDate,
            ToolTipKey = LorneRix.AdditionalParameterIdDelistDate,
            DataType = ComparingType.UnixTime,
            Value = symbol.DelistDate,
            SortIndex = 105
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDelistDate,
            NameKey = LorneRix.AdditionalParameterIdDelistDate,
            ToolTipKey = LorneRix.AdditionalParameterIdDelistDate,
            DataType = ComparingType.UnixTime,
            Value = symbol.DelistDate,
            SortIndex = 105
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdExchangeDelistDate,
            NameKey = LorneRix.AdditionalParameterIdExchangeDelistDate,
            ToolTipKey = LorneRix.AdditionalParameterIdExchangeDelistDate,
            DataType = ComparingType.UnixTime,
            Value = symbol.ExchangeDelistDate,
            SortIndex = 110
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdActivationDate,
            NameKey = LorneRix.AdditionalParameterIdActivationDate,
            ToolTipKey = LorneRix.AdditionalParameterIdActivationDate,
            DataType = ComparingType.UnixTime,
            Value = symbol.ActivationDate,
            SortIndex = 115
        });
        
        // Integer-typed entries pass the server's values through unchanged.
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdNumerator,
            NameKey = LorneRix.AdditionalParameterIdNumerator,
            ToolTipKey = LorneRix.AdditionalParameterIdNumerator,
            DataType = ComparingType.Integer,
            Value = symbol.Numerator,
            SortIndex = 120
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDenominator,
            NameKey = LorneRix.AdditionalParameterIdDenominator,
            ToolTipKey = LorneRix.AdditionalParameterIdDenominator,
            DataType = ComparingType.Integer,
            Value = symbol.Denominator,
            SortIndex = 125
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPriceCode,
            NameKey = LorneRix.AdditionalParameterIdPriceCode,
            ToolTipKey = LorneRix.AdditionalParameterIdPriceCode,
            DataType = ComparingType.String,
            Value = symbol.PriceCode,
            SortIndex = 130
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRTSPriceCode,
            NameKey = LorneRix.AdditionalParameterIdRTSPriceCode,
            ToolTipKey = LorneRix.AdditionalParameterIdRTSPriceCode,
            DataType = ComparingType.String,
            Value = symbol.RTSPriceCode,
            SortIndex = 140
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRTSNumerator,
            NameKey = LorneRix.AdditionalParameterIdRTSNumerator,
            ToolTipKey = LorneRix.AdditionalParameterIdRTSNumerator,
            DataType = ComparingType.Integer,
            Value = symbol.RTSNumerator,
            SortIndex = 145
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRTSDenominator,
            NameKey = LorneRix.AdditionalParameterIdRTSDenominator,
            ToolTipKey = LorneRix.AdditionalParameterIdRTSDenominator,
            DataType = ComparingType.Integer,
            Value = symbol.RTSDenominator,
            SortIndex = 150
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRTSTickValue,
            NameKey = LorneRix.AdditionalParameterIdRTSTickValue,
            ToolTipKey = LorneRix.AdditionalParameterIdRTSTickValue,
            DataType = ComparingType.Double,
            Value = symbol.RTSTickValue,
            SortIndex = 155
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMarketRef,
            NameKey = LorneRix.AdditionalParameterIdMarketRef,
            ToolTipKey = LorneRix.AdditionalParameterIdMarketRef,
            DataType = ComparingType.String,
            Value = symbol.MarketRef,
            SortIndex = 160
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMarketRef2,
            NameKey = LorneRix.AdditionalParameterIdMarketRef2,
            ToolTipKey = LorneRix.AdditionalParameterIdMarketRef2,
            DataType = ComparingType.String,
            Value = symbol.MarketRef2,
            SortIndex = 165
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRealDecimals,
            NameKey = LorneRix.AdditionalParameterIdRealDecimals,
            ToolTipKey = LorneRix.AdditionalParameterIdRealDecimals,
            DataType = ComparingType.Integer,
            Value = symbol.RealDecimals,
            SortIndex = 170
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdClearingDecimals,
            NameKey = LorneRix.AdditionalParameterIdClearingDecimals,
            ToolTipKey = LorneRix.AdditionalParameterIdClearingDecimals,
            DataType = ComparingType.Integer,
            Value = symbol.ClearingDecimals,
            SortIndex = 175
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdGroup,
            NameKey = LorneRix.AdditionalParameterIdGroup,
            ToolTipKey = LorneRix.AdditionalParameterIdGroup,
            DataType = ComparingType.String,
            Value = symbol.Group,
            SortIndex = 180
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdVTT,
            NameKey = LorneRix.AdditionalParameterIdVTT,
            ToolTipKey = LorneRix.AdditionalParameterIdVTT,
            DataType = ComparingType.String,
            Value = symbol.VTT,
            SortIndex = 185
        });
        
        returnedSymbol.SymbolAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdSecurityGroup,
            NameKey = LorneRix.AdditionalParameterIdSecurityGroup,
            ToolTipKey = LorneRix.AdditionalParameterIdSecurityGroup,
            DataType = ComparingType.String,
            Value = symbol.SecurityGroup,
            SortIndex = 190
        });


        // Entries are appended in code order, but SortIndex, not list position, decides how they
        // are shown.
        return returnedSymbol;
    }

    /// <summary>
    /// Copies the order fields, showing a missing limit or stop price as 0. The server's TP and SL
    /// are offsets, turned into absolute prices from a base of the limit price, else the stop
    /// price, else 0. A limit of 100 with TP +2.5 and SL -2.0 gives TP 102.5 and SL 98.0.
    /// </summary>
    private MessageOpenOrder ProcessGetMessageOpenOrderInfo(ValvatixOrderResponse protoOrder)
    {
        var messageOpenOrder = new MessageOpenOrder(protoOrder.SymbolId)
        {
            AccountId = protoOrder.AccountId,
            OrderId = protoOrder.OrderId,
            Status = protoOrder.OrderStatus,
            OrderTypeId = protoOrder.OrderTypeId,
            Side = protoOrder.Side,
            TotalQuantity = protoOrder.TotalQuantity,
            FilledQuantity = protoOrder.FilledQuantity,
            LastUpdateTime = protoOrder.LastUpdateTime,
            Price = protoOrder.LimitPrice.GetValueOrDefault(),
            TriggerPrice = protoOrder.StopPrice.GetValueOrDefault(),
            OriginalStatus = protoOrder.OriginalStatus,
            TimeInForce = protoOrder.TimeInForce,
        };

        // With neither price set, the base is 0 and the absolute TP and SL equal the raw offsets.
        var basePrice = 0d;
        if (protoOrder.LimitPrice.HasValue)
            basePrice = protoOrder.LimitPrice.Value;
        else if (protoOrder.StopPrice.HasValue)
            basePrice = protoOrder.StopPrice.Value;

        if (protoOrder.TakeProfit.HasValue)
            messageOpenOrder.TakeProfit = SlTpHolder.CreateTP(basePrice + protoOrder.TakeProfit.Value, PriceMeasurement.Absolute, double.NaN, double.NaN);

        if (protoOrder.StopLoss.HasValue)
            messageOpenOrder.StopLoss = SlTpHolder.CreateSL(basePrice + protoOrder.StopLoss.Value, PriceMeasurement.Absolute);

        // The group id is set only when it is not empty, otherwise the message default stays.
        if (!string.IsNullOrEmpty(protoOrder.OrdersGroupId))
            messageOpenOrder.GroupId = protoOrder.OrdersGroupId;

        return messageOpenOrder;
    }

    private MessageTrade ProcessGetMessageTrade(ValvatixTrade trade)
    {
        // A missing trade price becomes 0. Gross PnL is attached only when the server reports one,
        // in the margin asset.
        var messageTrade = new MessageTrade()
        {
            AccountId = trade.AccountId,
            SymbolId = trade.SymbolId,
            TradeId = trade.TradeId,
            OrderId = trade.OrderId,
            Price = trade.Price.GetValueOrDefault(),
            Side = trade.Side,
            OrderTypeId = trade.OrderTypeId,
            Quantity = trade.Quantity,
            DateTime = trade.DateTime,
        };

        if (trade.PNL.HasValue)
        {
            messageTrade.GrossPnl = new PnLItem()
            {
                AssetID = LorneRix.AssetMarginId,
                Value = trade.PNL.Value
            };
        }

        return messageTrade;
    }

    private MessageOpenPosition ProcessGetMessageOpenPositionInfo(ValvatixPosition protoPosition)
    {
        // Copies the fields directly. No PnL is set here, and CalculatePnL gives it on request.
        return new MessageOpenPosition(protoPosition.SymbolId)
        {
            PositionId = protoPosition.PositionId,
            AccountId = protoPosition.AccountId,
            OpenTime = protoPosition.OpenTime,
            Side = protoPosition.Side,
            Quantity = protoPosition.Quantity,
            OpenPrice = protoPosition.OpenPrice
        };
    }

    private MessageAccount ProcessGetMessageAccount(ValvatixAccountSummary protoAccount)
    {
        // NettingType.Gross tells the platform that positions are not netted per symbol. Balance
        // is the server's balance in the margin asset.
        var messageAccount = new MessageAccount()
        {
            AccountId = protoAccount.Id,
            AccountName = protoAccount.Name,
            AssetId = LorneRix.AssetMarginId,
            Balance = protoAccount.Balance,
            NettingType = NettingType.Gross,
            AccountAdditionalInfo = new()
        };

        // AvailableBalance is the only extra entry with asset formatting. The other entries show
        // raw values with the comparison type given in DataType.
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdAvailableBalance,
            NameKey = LorneRix.AdditionalParameterIdAvailableBalance,
            ToolTipKey = LorneRix.AdditionalParameterIdAvailableBalance,
            DataType = ComparingType.Double,
            Value = protoAccount.AvailableBalance,
            FormattingDescription = new AssetFormattingDescription(LorneRix.AssetMarginId, protoAccount.AvailableBalance, true),
            SortIndex = 100
        });

        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdAlertingMargin,
            NameKey = LorneRix.AdditionalParameterIdAlertingMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdAlertingMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.AlertingMargin,
            SortIndex = 100
        });
        
        // Time-typed fields use UnixTime so the platform shows and sorts them as moments in time.
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdAlertingTime,
            NameKey = LorneRix.AdditionalParameterIdAlertingTime,
            ToolTipKey = LorneRix.AdditionalParameterIdAlertingTime,
            DataType = ComparingType.UnixTime,
            Value = protoAccount.AlertingTime,
            SortIndex = 105
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdBaseMargin,
            NameKey = LorneRix.AdditionalParameterIdBaseMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdBaseMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.BaseMargin,
            SortIndex = 110
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDayMargin,
            NameKey = LorneRix.AdditionalParameterIdDayMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdDayMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.DayMargin,
            SortIndex = 115
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdFeesAndCommissions,
            NameKey = LorneRix.AdditionalParameterIdFeesAndCommissions,
            ToolTipKey = LorneRix.AdditionalParameterIdFeesAndCommissions,
            DataType = ComparingType.Double,
            Value = protoAccount.FeesAndCommissions,
            SortIndex = 120
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdFilledDelta,
            NameKey = LorneRix.AdditionalParameterIdFilledDelta,
            ToolTipKey = LorneRix.AdditionalParameterIdFilledDelta,
            DataType = ComparingType.Double,
            Value  = protoAccount.FilledDelta,
            SortIndex = 125
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdFullMargin,
            NameKey = LorneRix.AdditionalParameterIdFullMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdFullMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.FullMargin,
            SortIndex = 130
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdImportedNetLiq,
            NameKey = LorneRix.AdditionalParameterIdImportedNetLiq,
            ToolTipKey = LorneRix.AdditionalParameterIdImportedNetLiq,
            DataType = ComparingType.Double,
            Value = protoAccount.ImportedNetLiq,
            SortIndex = 135
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdImportedNetLiqDate,
            NameKey = LorneRix.AdditionalParameterIdImportedNetLiqDate,
            ToolTipKey = LorneRix.AdditionalParameterIdImportedNetLiqDate,
            DataType = ComparingType.UnixTime,
            Value = protoAccount.ImportedNetLiqDate,
            SortIndex = 140
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdLongMp,
            NameKey = LorneRix.AdditionalParameterIdLongMp,
            ToolTipKey = LorneRix.AdditionalParameterIdLongMp,
            DataType = ComparingType.Double,
            Value = protoAccount.LongMp,
            SortIndex = 145
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMargin,
            NameKey = LorneRix.AdditionalParameterIdMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.Margin,
            SortIndex = 150
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMarginTime,
            NameKey = LorneRix.AdditionalParameterIdMarginTime,
            ToolTipKey = LorneRix.AdditionalParameterIdMarginTime,
            DataType = ComparingType.UnixTime,
            Value = protoAccount.MarginTime,
            SortIndex = 155
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMp,
            NameKey = LorneRix.AdditionalParameterIdMp,
            ToolTipKey = LorneRix.AdditionalParameterIdMp,
            DataType = ComparingType.Double,
            Value = protoAccount.Mp,
            SortIndex = 165
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdOvernightUpl,
            NameKey = LorneRix.AdditionalParameterIdOvernightUpl,
            ToolTipKey = LorneRix.AdditionalParameterIdOvernightUpl,
            DataType = ComparingType.Double,
            Value = protoAccount.OvernightUpl,
            SortIndex = 170
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPremium,
            NameKey = LorneRix.AdditionalParameterIdPremium,
            ToolTipKey = LorneRix.AdditionalParameterIdPremium,
            DataType = ComparingType.Double,
            Value = protoAccount.Premium,
            SortIndex = 175
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPreTradeMargin,
            NameKey = LorneRix.AdditionalParameterIdPreTradeMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdPreTradeMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.PreTradeMargin,
            SortIndex = 180
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPrevImportedNetLiq,
            NameKey = LorneRix.AdditionalParameterIdPrevImportedNetLiq,
            ToolTipKey = LorneRix.AdditionalParameterIdPrevImportedNetLiq,
            DataType = ComparingType.Double,
            Value = protoAccount.PrevImportedNetLiq,
            SortIndex = 185
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPrevImportedNetLiqDate,
            NameKey = LorneRix.AdditionalParameterIdPrevImportedNetLiqDate,
            ToolTipKey = LorneRix.AdditionalParameterIdPrevImportedNetLiqDate,
            DataType = ComparingType.UnixTime,
            Value = protoAccount.PrevImportedNetLiqDate,
            SortIndex = 190
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPrevMargin,
            NameKey = LorneRix.AdditionalParameterIdPrevMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdPrevMargin,
            DataType = ComparingType.Double,
            Value = protoAccount.PrevMargin,
            SortIndex = 195
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdUpl,
            NameKey = LorneRix.AdditionalParameterIdUpl,
            ToolTipKey = LorneRix.AdditionalParameterIdUpl,
            DataType = ComparingType.Double,
            Value = protoAccount.Upl,
            SortIndex = 200
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRpl,
            NameKey = LorneRix.AdditionalParameterIdRpl,
            ToolTipKey = LorneRix.AdditionalParameterIdRpl,
            DataType = ComparingType.Double,
            Value = protoAccount.Rpl,
            SortIndex = 200
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdShortMp,
            NameKey = LorneRix.AdditionalParameterIdShortMp,
            ToolTipKey = LorneRix.AdditionalParameterIdShortMp,
            DataType = ComparingType.Double,
            Value = protoAccount.ShortMp,
            SortIndex = 200
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdStatus,
            NameKey = LorneRix.AdditionalParameterIdStatus,
            ToolTipKey = LorneRix.AdditionalParameterIdStatus,
            DataType = ComparingType.Double,
            Value = protoAccount.Status,
            SortIndex = 205
        });
        
        // Flag fields use Bool so they show as yes or no values.
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdUsePlForMargin,
            NameKey = LorneRix.AdditionalParameterIdUsePlForMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdUsePlForMargin,
            DataType = ComparingType.Bool,
            Value = protoAccount.UsePlForMargin,
            SortIndex = 210
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdWideMarket,
            NameKey = LorneRix.AdditionalParameterIdWideMarket,
            ToolTipKey = LorneRix.AdditionalParameterIdWideMarket,
            DataType = ComparingType.Integer,
            Value = protoAccount.WideMarket,
            SortIndex = 215
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdActiveTimeStart,
            NameKey = LorneRix.AdditionalParameterIdActiveTimeStart,
            ToolTipKey = LorneRix.AdditionalParameterIdActiveTimeStart,
            DataType = ComparingType.String,
            Value = protoAccount.ActiveTimeStart,
            SortIndex = 220
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdActiveTimeStop,
            NameKey = LorneRix.AdditionalParameterIdActiveTimeStop,
            ToolTipKey = LorneRix.AdditionalParameterIdActiveTimeStop,
            DataType = ComparingType.String,
            Value = protoAccount.ActiveTimeStop,
            SortIndex = 225
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDayLossLimit,
            NameKey = LorneRix.AdditionalParameterIdDayLossLimit,
            ToolTipKey = LorneRix.AdditionalParameterIdDayLossLimit,
            DataType = ComparingType.Double,
            Value = protoAccount.DayLossLimit,
            SortIndex = 230
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDayLossLimitPc,
            NameKey = LorneRix.AdditionalParameterIdDayLossLimitPc,
            ToolTipKey = LorneRix.AdditionalParameterIdDayLossLimitPc,
            DataType = ComparingType.Double,
            Value = protoAccount.DayLossLimitPc,
            SortIndex = 235
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDeleted,
            NameKey = LorneRix.AdditionalParameterIdDeleted,
            ToolTipKey = LorneRix.AdditionalParameterIdDeleted,
            DataType = ComparingType.Bool,
            Value = protoAccount.Deleted,
            SortIndex = 240
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdDisplayName,
            NameKey = LorneRix.AdditionalParameterIdDisplayName,
            ToolTipKey = LorneRix.AdditionalParameterIdDisplayName,
            DataType = ComparingType.String,
            Value = protoAccount.DisplayName,
            SortIndex = 245
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdEnabled,
            NameKey = LorneRix.AdditionalParameterIdEnabled,
            ToolTipKey = LorneRix.AdditionalParameterIdEnabled,
            DataType = ComparingType.String,
            Value = protoAccount.Enabled,
            SortIndex = 250
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdFirm,
            NameKey = LorneRix.AdditionalParameterIdFirm,
            ToolTipKey = LorneRix.AdditionalParameterIdFirm,
            DataType = ComparingType.String,
            Value = protoAccount.Firm,
            SortIndex = 255
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdFirmId,
            NameKey = LorneRix.AdditionalParameterIdFirmId,
            ToolTipKey = LorneRix.AdditionalParameterIdFirmId,
            DataType = ComparingType.String,
            Value = protoAccount.FirmId,
            SortIndex = 260
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdGroupName,
            NameKey = LorneRix.AdditionalParameterIdGroupName,
            ToolTipKey = LorneRix.AdditionalParameterIdGroupName,
            DataType = ComparingType.String,
            Value = protoAccount.GroupName,
            SortIndex = 265
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdLossLimit,
            NameKey = LorneRix.AdditionalParameterIdLossLimit,
            ToolTipKey = LorneRix.AdditionalParameterIdLossLimit,
            DataType = ComparingType.Double,
            Value = protoAccount.LossLimit,
            SortIndex = 270
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdLossLimitPc,
            NameKey = LorneRix.AdditionalParameterIdLossLimitPc,
            ToolTipKey = LorneRix.AdditionalParameterIdLossLimitPc,
            DataType = ComparingType.Double,
            Value = protoAccount.LossLimitPc,
            SortIndex = 275
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMarginPc,
            NameKey = LorneRix.AdditionalParameterIdMarginPc,
            ToolTipKey = LorneRix.AdditionalParameterIdMarginPc,
            DataType = ComparingType.Double,
            Value = protoAccount.MarginPc,
            SortIndex = 280
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMarginType,
            NameKey = LorneRix.AdditionalParameterIdMarginType,
            ToolTipKey = LorneRix.AdditionalParameterIdMarginType,
            DataType = ComparingType.String,
            Value = protoAccount.MarginType,
            SortIndex = 285
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMaxAccountPosition,
            NameKey = LorneRix.AdditionalParameterIdMaxAccountPosition,
            ToolTipKey = LorneRix.AdditionalParameterIdMaxAccountPosition,
            DataType = ComparingType.Integer,
            Value = protoAccount.MaxAccountPosition,
            SortIndex = 290
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMaxClipSize,
            NameKey = LorneRix.AdditionalParameterIdMaxClipSize,
            ToolTipKey = LorneRix.AdditionalParameterIdMaxClipSize,
            DataType = ComparingType.Integer,
            Value = protoAccount.MaxClipSize,
            SortIndex = 295
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMinBalance,
            NameKey = LorneRix.AdditionalParameterIdMinBalance,
            ToolTipKey = LorneRix.AdditionalParameterIdMinBalance,
            DataType = ComparingType.Double,
            Value = protoAccount.MinBalance,
            SortIndex = 300
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdMode,
            NameKey = LorneRix.AdditionalParameterIdMode,
            ToolTipKey = LorneRix.AdditionalParameterIdMode,
            DataType = ComparingType.String,
            Value = protoAccount.Mode,
            SortIndex = 305
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdOptionsSettlement,
            NameKey = LorneRix.AdditionalParameterIdOptionsSettlement,
            ToolTipKey = LorneRix.AdditionalParameterIdOptionsSettlement,
            DataType = ComparingType.Bool,
            Value = protoAccount.OptionsSettlement,
            SortIndex = 315
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdOrderRouting,
            NameKey = LorneRix.AdditionalParameterIdOrderRouting,
            ToolTipKey = LorneRix.AdditionalParameterIdOrderRouting,
            DataType = ComparingType.Bool,
            Value = protoAccount.OrderRouting,
            SortIndex = 320
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdOvernightMarginPc,
            NameKey = LorneRix.AdditionalParameterIdOvernightMarginPc,
            ToolTipKey = LorneRix.AdditionalParameterIdOvernightMarginPc,
            DataType = ComparingType.Double,
            Value = protoAccount.OvernightMarginPc,
            SortIndex = 325
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPlRollover,
            NameKey = LorneRix.AdditionalParameterIdPlRollover,
            ToolTipKey = LorneRix.AdditionalParameterIdPlRollover,
            DataType = ComparingType.Bool,
            Value = protoAccount.PlRollover,
            SortIndex = 330
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPositionRollover,
            NameKey = LorneRix.AdditionalParameterIdPositionRollover,
            ToolTipKey = LorneRix.AdditionalParameterIdPositionRollover,
            DataType = ComparingType.Bool,
            Value = protoAccount.PositionRollover,
            SortIndex = 335
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPreTradeDisabled,
            NameKey = LorneRix.AdditionalParameterIdPreTradeDisabled,
            ToolTipKey = LorneRix.AdditionalParameterIdPreTradeDisabled,
            DataType = ComparingType.Bool,
            Value = protoAccount.PreTradeDisabled,
            SortIndex = 340
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdPriceBanding,
            NameKey = LorneRix.AdditionalParameterIdPriceBanding,
            ToolTipKey = LorneRix.AdditionalParameterIdPriceBanding,
            DataType = ComparingType.Integer,
            Value = protoAccount.PriceBanding,
            SortIndex = 350
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdRiskDetails,
            NameKey = LorneRix.AdditionalParameterIdRiskDetails,
            ToolTipKey = LorneRix.AdditionalParameterIdRiskDetails,
            DataType = ComparingType.String,
            Value = protoAccount.RiskDetails,
            SortIndex = 355
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdUsePremiumForMargin,
            NameKey = LorneRix.AdditionalParameterIdUsePremiumForMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdUsePremiumForMargin,
            DataType = ComparingType.Bool,
            Value = protoAccount.UsePremiumForMargin,
            SortIndex = 360
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdWarningThresholdLossLimit,
            NameKey = LorneRix.AdditionalParameterIdWarningThresholdLossLimit,
            ToolTipKey = LorneRix.AdditionalParameterIdWarningThresholdLossLimit,
            DataType = ComparingType.Integer,
            Value = protoAccount.WarningThresholdLossLimit,
            SortIndex = 365
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdWarningThresholdMargin,
            NameKey = LorneRix.AdditionalParameterIdWarningThresholdMargin,
            ToolTipKey = LorneRix.AdditionalParameterIdWarningThresholdMargin,
            DataType = ComparingType.Integer,
            Value = protoAccount.WarningThresholdMargin,
            SortIndex = 370
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdWarningThresholdMinNetEquity,
            NameKey = LorneRix.AdditionalParameterIdWarningThresholdMinNetEquity,
            ToolTipKey = LorneRix.AdditionalParameterIdWarningThresholdMinNetEquity,
            DataType = ComparingType.Double,
            Value = protoAccount.WarningThresholdMinNetEquity,
            SortIndex = 375
        });
        
        messageAccount.AccountAdditionalInfo.Add(new(){
            GroupInfo = LorneRix.AdditionalParameterGroupInfo,
            Id = LorneRix.AdditionalParameterIdWarningThresholdPl,
            NameKey = LorneRix.AdditionalParameterIdWarningThresholdPl,
            ToolTipKey = LorneRix.AdditionalParameterIdWarningThresholdPl,
            DataType = ComparingType.Integer,
            Value = protoAccount.WarningThresholdPl,
            SortIndex = 380
        });

        // The account message carries every extra entry in one group, ordered for display by
        // SortIndex.
        return messageAccount;
    }

    /// <summary>
    /// Identifies a level by its price text followed by the side's description, so an ask and a bid
    /// at the same price get different ids. A volume of 0 marks the level Closed, which tells the
    /// platform to remove it.
    /// </summary>
    private Level2Quote ProcessGetQuoteLevel2(QuotePriceType quotePriceType, string symbolId, MarketDepth.Types.DepthLine depth, DateTime eventTime)
    {
        // The protocol price is converted to decimal, then to double. That double serves both as
        // the price and as the text part of the level id.
        var priceText = (double)ValvatixConverters.ToDecimal(depth.Price).Value;

        return new Level2Quote(
            quotePriceType,
            symbolId,
            priceText.ToString() + quotePriceType.GetDescription(),
            priceText,
            depth.Volume,
            eventTime)
        {
            Closed = depth.Volume == 0
        };
    }


    /// <summary>
    /// Reads year and month from a yyyyMMdd-style code and ignores the day digits, using the third
    /// Friday from GetExpirationDay instead. A year outside 1 to 9999 or a month outside 1 to 12
    /// makes DateTime throw. The exception is logged and false is returned, with expirationDate
    /// left at default.
    /// </summary>
    private bool GetExpirationDate(int expirationDateCode, out DateTime expirationDate)
    {
        expirationDate = default;

        try
        {
            // Integer division: 12340600 / 10000 = 1234, and 12340600 / 100 % 100 = 6.
            var year = expirationDateCode / 10000;
            var month = expirationDateCode / 100 % 100;
            var day = GetExpirationDay(year, month);
            expirationDate = new DateTime(year, month, day, 0, 0, 0, DateTimeKind.Utc);
        }
        catch (Exception exception)
        {
            Core.Instance.Loggers.Log(exception);
            return false;
        }

        return true;
    }

    /// <summary>
    /// Returns the day of the month of the third Friday. From the first of the month it counts the
    /// days to Friday, adds 7 if the count is negative, then adds two weeks. A month starting on a
    /// Saturday gives 5 - 6 = -1, which becomes 6, so day 1 + 6 + 14 = 21. A month starting on a
    /// Friday gives day 15.
    /// </summary>
    private int GetExpirationDay(int year, int month)
    {
        var date = new DateTime(year, month, 1);
        var daysToSkip = (int)DayOfWeek.Friday - (int)date.DayOfWeek;
        if (daysToSkip < 0)
        {
            daysToSkip += 7;
        }
        // The first Friday is at most day 7, so the result is at most day 21 and stays in the same
        // month.
        return date.AddDays(daysToSkip + 14).Day;
    }

    /// <summary>
    /// Splits a platform id by the configured separator strings into exchange, market ID and
    /// currency. Parts after the third are ignored, and fewer than three parts give three empty
    /// strings.
    /// </summary>
    private (string, string, string) GetStringPartsSymbolConvertToValvatixMarketID(string symbolId)
    {
        var exchangeIDMarketIDSplited = symbolId.Split(LorneRix.CharsGetMessageSymbolInfo, StringSplitOptions.None);
        if (exchangeIDMarketIDSplited.Length < 3)
        {
            return (string.Empty, string.Empty, string.Empty);
        }

        return (exchangeIDMarketIDSplited[0], exchangeIDMarketIDSplited[1], exchangeIDMarketIDSplited[2]);
    }

    /// <summary>
    /// Builds the month suffix as ":" plus the month constant, the year modulo 100 and ":S". The
    /// year is not padded, so a year ending in 07 adds "7".
    /// </summary>
    private string GetStringMonthAndYear(DateTime dateTime)
    {
        // The arms cover 1 to 12, every value that DateTime.Month can take.
        var month = dateTime.Month switch
        {
            1 => LorneRix.MonthJan,
            2 => LorneRix.MonthFeb,
            3 => LorneRix.MonthMar,
            4 => LorneRix.MonthApr,
            5 => LorneRix.MonthMay,
            6 => LorneRix.MonthJun,
            7 => LorneRix.MonthJul,
            8 => LorneRix.MonthAug,
            9 => LorneRix.MonthSep,
            10 => LorneRix.MonthOct,
            11 => LorneRix.MonthNov,
            12 => LorneRix.MonthDec
        };

        return $":{month}{dateTime.Year % 100}:S";
    }

    /// <summary>
    /// Builds a new Regex from the configured pattern on every call and tests the id with it. It
    /// runs once per symbol in searches, contract lists and symbol conversions.
    /// </summary>
    private bool IsContractFuture(string symbolId)
    {
        System.Text.RegularExpressions.Regex re = new(LorneRix.RegexIsContractFuture, System.Text.RegularExpressions.RegexOptions.None);
        return re.IsMatch(symbolId);
    }

    /// <summary>
    /// Resolves one preset through GetNonFixedSymbol, which also caches it, and appends it only
    /// when the lookup succeeds. ValvatixSymbol.CreateID builds the id from the exchange, the
    /// market ID and a string of MonthNov, exchange, "_", market ID, a space and the month suffix.
    /// The request sets no cancellation token.
    /// </summary>
    private void AddSymbol(string exchange, string marketId, string monthAndYear, List<MessageSymbol> symbols)
    {
        var symbol = GetNonFixedSymbol(new GetSymbolRequestParameters()
        {
            SymbolId = ValvatixSymbol.CreateID(exchange, marketId, $"{LorneRix.MonthNov}{exchange}_{marketId} {monthAndYear}")
        });

        if (symbol is not null)
            symbols.Add(symbol);
    }
}
