/*
 * Adapts the platform's vendor contract to a Bybit V5 connection. It builds the connection's
 * settings page, turns the saved values into a BybitClientSettings, and hands every platform call
 * to an inner vendor chosen at connect time. Connect must run first: it builds a
 * BybitV5VendorServiceImpl for the market connection type or a BybitTradingVendor with API keys
 * for the local type, stores it in _client and subscribes to its messages. Later calls forward to
 * _client, most through the null-conditional operator so they yield null or false when no inner
 * vendor exists. One ExternalMarketDataVendor, made in the constructor, goes to whichever inner
 * vendor Connect creates.
 */
using BybitV5API.Market;
using BybitV5API.Trading;
using BybitV5API.Utils;
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.DataLayer.ExternalMarketDataVendor;

namespace BybitV5Vendor;

public class BybitVendor : Vendor
{
    /// <summary>
    /// Inner vendor set by Connect; null until Connect passes its checks for the market or local
    /// type, replaced on each later Connect, and left in place by Disconnect.
    /// </summary>
    private Vendor? _client;
    /// <summary>
    /// Created once per BybitVendor and handed to each inner vendor Connect builds, so its
    /// configuration applies to both market and trading connections.
    /// </summary>
    private readonly ExternalMarketDataVendor _externalMarketDataVendor;

    /// <summary>
    /// The core's file and this vendor's file must carry the program's signature, and both must
    /// belong to one build; the checks run once per process before the first instance is created.
    /// </summary>
    static BybitVendor()
    {
        App.Integrity.SignatureGuard.EnsureSigned(typeof(Core).Assembly.Location);
        App.Integrity.SignatureGuard.EnsureSigned(typeof(BybitVendor).Assembly.Location);

        App.Integrity.AssemblyGuard.EnsureSameIdentity(typeof(Core).Assembly, typeof(BybitVendor).Assembly);
    }

    public BybitVendor()
    {
        // Sets MaxNativeTicksLoadingPeriod to one hour, and lets quote-asset volume be calculated
        // only for symbols ending in "USDT": "BTCUSDT" passes the predicate, "BTCUSD" does not.
        _externalMarketDataVendor = new ExternalMarketDataVendor
        {
            MaxNativeTicksLoadingPeriod = TimeSpan.FromHours(1),
            AllowCalculateQuoteAssetVolumePredicate = symbol => symbol.EndsWith("USDT")
        };
    }

    /// <summary>
    /// Static description the platform reads: the vendor name, one default connection created with
    /// autoConnect on, and the settings tree whose values Connect later reads by group name and
    /// item name.
    /// </summary>
    public static VendorMetaData GetVendorMetaData()
    {
        return new VendorMetaData
        {
            VendorName = Resources.VendorName,

            GetDefaultConnections = () => new List<ConnectionInfo>
            {
                CreateDefaultConnectionInfo(typeof(BybitVendor).Assembly, Resources.VendorName, Resources.VendorName, Resources.deposite, autoConnect: true, links: new List<ConnectionInfoLink>
                {
                    new()
                    {
                        Text = loc._("introduction", null, "base/wiki/hidden_phrases.htm"),
                        URL = "https://docs.example/vendors-setup/bybit/bybit-v5-setup.html"
                    }
                })
            },

            GetConnectionParameters = () =>
            {
                // Connect compares the saved connection type with these values: the market item
                // builds a data-only client, and the local item builds a trading client that needs
                // API keys.
                var connectionItems = new SelectItem(Resources.market, Resources.market);
                var localConnection = new SelectItem(Resources.local, Resources.local);
                var demoEnvironment = new SelectItem(Resources.realDemoAccount, Resources.realDemoAccount);
                // realConnection and demoConnection store the constants CONNECTION_REAL and
                // CONNECTION_DEMO as their values, while demoEnvironment stores its text; Connect
                // checks the saved environment against Resources.realDemoAccount and
                // CONNECTION_DEMO.
                var realConnection = new SelectItem(Resources.realAccount, CONNECTION_REAL);
                var demoConnection = new SelectItem(Resources.demoAccount, CONNECTION_DEMO);

                // Enables dependent items only while the CONNECTION radio is set to the local
                // item, so the keys and the environment can be edited only for the trading
                // connection type.
                var environmentRelationLocal = new SettingItemRelationEnability(CONNECTION, new object[] { localConnection });

                // Two groups, connection and trading; Connect reads each value with the path group
                // name then item name, so renaming an item here needs the same change in Connect.
                return new List<SettingItem>
                {
                    new SettingItemGroup(Resources.connection,
                    new List<SettingItem>
                    {
                        //Connection type
                        new SettingItemRadioLocalized(CONNECTION, connectionItems, new List<SelectItem> { connectionItems, localConnection }),

                        new SettingItemString(Resources.apiKey, string.Empty)
                        {
                            Text = loc.key("apikey"),
                            Relation = environmentRelationLocal
                        },

                        new SettingItemPassword(Resources.secretKey, new PasswordHolder(Resources.demo, true, Resources.demo))
                        {
                            Text = loc.key("secretkey"),
                            Relation = environmentRelationLocal
                        },


                        new SettingItemSelectorLocalized(Resources.environment, realConnection, new List<SelectItem>{demoEnvironment, realConnection, demoConnection }){ Relation = environmentRelationLocal},
                        // The exchange's addresses: empty takes the environment's hosts.
                        new SettingItemString(BybitV5Consts.RestUrlName, string.Empty),
                        new SettingItemString(BybitV5Consts.WsUrlName, string.Empty),
                    }),
                    new SettingItemGroup(Resources.trading,
                    new List<SettingItem>
                    {
                        new SettingItemBooleanSwitcher(Resources.spotTrading, true)
                        {
                            Text = loc._(Resources.spotTrading, null, "base/wiki/hidden_phrases.htm")
                        },
                        new SettingItemBooleanSwitcher(Resources.inverseTrading, true)
                        {
                            Text = loc._(Resources.inverseTrading, null, "base/wiki/hidden_phrases.htm")
                        },
                        new SettingItemBooleanSwitcher(Resources.linearTrading, true)
                        {
                            Text = loc._(Resources.linearTradingText, null, "base/wiki/hidden_phrases.htm")
                        },
                        new SettingItemBooleanSwitcher(Resources.optionsTrading, true)
                        {
                            Text = loc._(Resources.optionsTrading, null, "base/wiki/hidden_phrases.htm")
                        },
                        new SettingItemSelector(Resources.intervalKey, Resources.auto,
                        new []
                        {
                            Resources.auto,
                            Resources.dot1,
                            Resources.dot2,
                            Resources.dot5,
                            Resources.dot10,
                            Resources.dot20,
                            Resources.dot50,
                            Resources.dot100,
                            Resources.dot200,
                            Resources.dot500,
                            Resources.dot1_,
                        })
                        {
                            // Connect reads this selector's value into its local named category,
                            // which then drives the demo and real-account remapping; auto is the
                            // default.
                            Text = Resources.deposite_interval
                        },
                        new SettingItemSelectorLocalized(Resources.category, (IComparable)Resources.category_spot,
                            new List<SelectItem>
                            {
                                new(Resources.categoryCross, Resources.category_spot),
                                new(Resources.categoryIsolated, Resources.categoryIsolatedValue),
                                new(Resources.categoryFullPortfolioMargin, Resources.categoryFullPortfolioMarginValue),
                            })
                        {
                            // Enabled only while the selector above is auto, and Connect also
                            // drops this value unless that selector is still auto and the
                            // connection is neither demo nor real account.
                            Text = Resources.spot_margin_mode,
                            Relation = new SettingItemRelationEnability(Resources.intervalKey, new string[] { Resources.auto })
                        },
                        new SettingItemSelector(Resources.productKey, Resources.classic, new []{Resources.classic, Resources.arbitrage})
                        {
                            // Connect reads this value into environmentSpotType; classic versus
                            // anything else decides the remapping for demo and real accounts.
                            Text = Resources.product,
                        },
                        new SettingItemBoolean(Resources.loadUserTradesHistory, false)
                        {
                            Text = loc.key("loadUserTradesHistory"),
                        },
                        new SettingItemBoolean(Resources.loadUserOrdersHistory, false)
                        {
                            Text = loc.key("loadUserOrdersHistory"),
                        },
                        new SettingItemBoolean(Resources.loadOpenInterestKey, false)
                        {
                            Text = loc.key("loadOpenInterest"),
                        },
                    })
                };
            }
        };
    }

    /// <summary>
    /// Connection method logic
    /// </summary>
    /// <param name="connectRequestParameters"></param>
    /// <returns></returns>
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        // Fails before any settings are read when the OS reports no network available.
        if (!NetworkInterface.GetIsNetworkAvailable())
            return ConnectionResult.CreateFail(loc._("no_internet_connection", null, "base/wiki/hidden_phrases.htm"), null);

        var settings = connectRequestParameters.ConnectionSettings;

        // An unsaved connection type reads as empty and ends the connect here, before any client
        // is built.
        var connection = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, CONNECTION });
        if (string.IsNullOrEmpty(connection))
            return ConnectionResult.CreateFail(loc._("error_api_key_and_api_secret_is_empty", null, "base/wiki/hidden_phrases.htm"), null);

        var environment = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, Resources.environment });
        if (string.IsNullOrEmpty(environment))
            return ConnectionResult.CreateFail(loc._("error_environment_is_empty", null, "base/wiki/hidden_phrases.htm"), null);

        // isDemo and isRealAccount can be true only for the local connection type; the selector's
        // default, CONNECTION_REAL, matches neither comparison, so both stay false for it.
        bool isLocal = connection == Resources.local;
        bool isDemo = isLocal && environment == Resources.realDemoAccount;
        bool isRealAccount = isLocal && environment == CONNECTION_DEMO;

        bool useSpot = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.spotTrading });
        bool useInverse = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.inverseTrading });
        bool useLinear = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.linearTrading });
        bool useOptions = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.optionsTrading });
        // The four switches default to true on the settings page, but a missing value reads as
        // false here, so at least one must be saved as on.
        if (!useSpot && !useInverse && !useLinear && !useOptions)
            return ConnectionResult.CreateFail(loc._("at_least_one_trading_type_must_be_selected", null, "base/wiki/hidden_phrases.htm"), null);

        string category = settings.GetValueOrDefault(string.Empty, new string[] { Resources.trading, Resources.intervalKey });
        string environmentSpotType = settings.GetValueOrDefault(string.Empty, new string[] { Resources.trading, Resources.productKey });
        var loadOpenInterest = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.loadOpenInterestKey });
        var interval = settings.GetValueOrDefault(Resources.category_spot, new string[] { Resources.trading, Resources.category });


        // Keeps the selections as made before the remapping below; accountspotTypeCategory always
        // reaches the settings unchanged, and accountspotTypeEnvironment changes only for demo or
        // real accounts.
        string accountspotTypeCategory = category;
        string accountspotTypeEnvironment = environmentSpotType;

        if (isDemo)
        {
            // Demo remapping: dot1 becomes Resources.category_USDT, dot500 becomes "Isolated",
            // dot1_ becomes "PortfolioMargin", and any other choice, auto included, becomes
            // Resources.autoDemo; selecting dot500 in demo gives category "Isolated".
            if (category != Resources.dot1)
            {
                if (category == Resources.dot500)
                    category = "Isolated";
                else if (category == Resources.dot1_)
                    category = "PortfolioMargin";
                else
                    category = Resources.autoDemo;
            }
            else
                category = Resources.category_USDT;

            // classic sets both spot-type values to Resources.isolated; any other saved product,
            // arbitrage or an empty value, sets both to Resources.demoArbitrage.
            if (environmentSpotType == Resources.classic)
            {
                environmentSpotType = Resources.isolated;
                accountspotTypeEnvironment = Resources.isolated;
            }
            else
            {
                environmentSpotType = Resources.demoArbitrage;
                accountspotTypeEnvironment = Resources.demoArbitrage;
            }
        }

        // Real-account remapping: dot1 becomes Resources.crossDefault and anything else
        // Resources.cross; environmentSpotType itself stays as selected, and only the account
        // value changes.
        if (isRealAccount)
        {
            if (category != Resources.dot1)
                category = Resources.cross;
            else
                category = Resources.crossDefault;

            if (environmentSpotType == Resources.classic)
                accountspotTypeEnvironment = Resources.crossClassic;
            else
                accountspotTypeEnvironment = Resources.crossArbitrage;
        }

        // interval survives only for a non-demo, non-real connection whose selector is auto and
        // whose margin choice is not category_spot; for example, auto with categoryIsolatedValue
        // keeps categoryIsolatedValue, while dot5 or any demo connection gives an empty string.
        interval = isDemo || isRealAccount || interval == Resources.category_spot || category != Resources.auto ? string.Empty : interval;

        // Positional arguments are passed in this order: remapped category, remapped spot type,
        // account spot type, original category, then the two flags and interval; the trading
        // switches and open-interest flag are set afterwards.
        BybitClientSettings? _settings = new BybitClientSettings(category, environmentSpotType, accountspotTypeEnvironment, accountspotTypeCategory, isDemo, isRealAccount, interval)
        {
            UseSpot = useSpot,
            UseInverse = useInverse,
            UseLinear = useLinear,
            UseOptions = useOptions,
            LoadOpenInterest = loadOpenInterest
        };

        // Addresses given in the connection's settings take the place of the environment's hosts.
        var restUrl = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, BybitV5Consts.RestUrlName });
        // Trailing slashes are trimmed so paths can be appended; the REST override also replaces
        // the server-time host, and an empty value keeps what the settings object already holds.
        if (!string.IsNullOrEmpty(restUrl))
            _settings.Rest = _settings.ServerTimeRest = restUrl.TrimEnd('/');
        var wsUrl = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, BybitV5Consts.WsUrlName })?.TrimEnd('/');
        // One websocket base feeds all six endpoints by appending fixed paths, such as base plus
        // "/v5/public/linear" for perpetual; an empty value leaves every websocket address as it
        // was.
        if (!string.IsNullOrEmpty(wsUrl))
        {
            _settings.SpotWss = wsUrl + "/v5/public/spot";
            _settings.PerpetualWss = wsUrl + "/v5/public/linear";
            _settings.InverseWss = wsUrl + "/v5/public/inverse";
            _settings.OptionsWss = wsUrl + "/v5/public/option";
            _settings.PrivateWss = wsUrl + "/v5/private";
            _settings.TradingWss = wsUrl + "/v5/trade";
        }

        // Read from a top-level item that this vendor's settings page does not declare; when
        // absent or empty, the vendor name is used instead.
        var productRelativePath = settings.GetValueOrDefault(string.Empty, new string[] { Resources.productRelativePathKey });
        if (string.IsNullOrEmpty(productRelativePath))
            productRelativePath = Resources.VendorName;

        // The market type needs no keys and builds a market-data client; the local type below
        // requires both keys before any client is made.
        if (connection == Resources.market)
        {
            var marketClient = new BybitMarketClient(_settings);

            _client = new BybitV5VendorServiceImpl(marketClient, _externalMarketDataVendor, productRelativePath);
        }
        else if (connection == Resources.local)
        {
            // An empty API key or secret returns a failure before any trading client or
            // subscription exists.
            _settings.ApiKey = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, Resources.apiKey });
            if (string.IsNullOrEmpty(_settings.ApiKey))
                return ConnectionResult.CreateFail(loc._("error_api_key_is_empty", null, "base/wiki/hidden_phrases.htm"), null);

            _settings.SecretKey = settings.GetValueOrDefault(string.Empty, new string[] { Resources.connection, Resources.secretKey });
            if (string.IsNullOrEmpty(_settings.SecretKey))
                return ConnectionResult.CreateFail(loc._("error_secret_api_is_empty", null, "base/wiki/hidden_phrases.htm"), null);

            var tradingClient = new BybitTradingClient(_settings);

            // The two history-loading flags come from the trading group and default to false,
            // matching the page's defaults.
            _client = new BybitV5Trading.BybitTradingVendor(tradingClient, _externalMarketDataVendor, productRelativePath)
            {
                LoadUserTradesHistory = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.loadUserTradesHistory }),
                LoadUserOrdersHistory = settings.GetValueOrDefault(false, new string[] { Resources.trading, Resources.loadUserOrdersHistory })
            };
        }

        // Subscribed before the inner Connect runs, so messages the inner vendor raises while
        // connecting are already forwarded; Disconnect removes this handler.
        _client.NewMessage += OnNewMessage;

        // Passes the inner vendor's result through unchanged.
        return _client?.Connect(connectRequestParameters);
    }

    /// <summary>
    /// Runs only when Connect has built an inner vendor.
    /// </summary>
    public override void OnConnected(CancellationToken token)
    {
        _client?.OnConnected(token);
    }

    public override void Disconnect()
    {
        // The inner vendor is disconnected before its handler is detached; the base Disconnect
        // runs whether or not a client exists.
        if (_client != null)
        {
            _client.Disconnect();
            _client.NewMessage -= OnNewMessage;
        }

        base.Disconnect();
    }

    public override PingResult Ping()
    {
        return _client?.Ping();
    }

    /// <summary>
    /// Re-publishes each inner-vendor message through this vendor's PushMessage, so the platform
    /// receives it from BybitVendor.
    /// </summary>
    private void OnNewMessage(object sender, VendorEventArgs e)
    {
        PushMessage(e.Message);
    }

    /// <summary>
    /// Unlike most forwards here, there is no null check, so a call before a client exists throws
    /// NullReferenceException; GetAccounts and GetCryptoAssetBalances behave the same way.
    /// </summary>
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        return _client.GetRules(token);
    }

    public override IList<MessageAccount> GetAccounts(CancellationToken token)
    {
        return _client.GetAccounts(token);
    }

    public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
    {
        return _client.GetCryptoAssetBalances(token);
    }

    public override IList<MessageSymbol> GetSymbols(CancellationToken token) => _client?.GetSymbols(token);

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => _client?.GetSymbolTypes(token);

    public override IList<MessageAsset> GetAssets(CancellationToken token) => _client?.GetAssets(token);

    public override IList<MessageExchange> GetExchanges(CancellationToken token) => _client?.GetExchanges(token);

    /// <summary>
    /// Reports false when no inner vendor exists.
    /// </summary>
    public override bool AllowNonFixedList => _client?.AllowNonFixedList ?? false;

    /// <summary>
    /// Symbol, contract, strike and option-series lookups below return null until Connect has built
    /// an inner vendor.
    /// </summary>
    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        => _client?.GetFutureContracts(requestParameters);

    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) => _client?.GetNonFixedSymbol(requestParameters);

    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => _client?.SearchSymbols(requestParameters);

    public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters) => _client?.GetStrikes(requestParameters);

    public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        => _client?.GetOptionSeries(requestParameters);

    public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => _client?.GetAllowedOrderTypes(token);

    /// <summary>
    /// Order and position queries and trading operations below also return null without an inner
    /// vendor, so no request is sent in that case.
    /// </summary>
    public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
    {
        return _client?.GetPendingOrders(token);
    }

    public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
    {
        return _client?.GetPositions(token);
    }

    public override PnL CalculatePnL(PnLRequestParameters parameters)
    {
        return _client?.CalculatePnL(parameters);
    }

    public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
    {
        return _client?.PlaceOrder(parameters);
    }

    public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
    {
        return _client?.ModifyOrder(parameters);
    }

    public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
    {
        return _client?.CancelOrder(parameters);
    }

    public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
    {
        return _client?.ClosePosition(parameters);
    }

    public override MarginInfo GetMarginInfo(OrderRequestParameters orderRequestParameters)
    {
        return _client?.GetMarginInfo(orderRequestParameters);
    }

    /// <summary>
    /// Only an inner vendor that implements IBalanceCalculatorFactory supplies a calculator; any
    /// other inner vendor, or none, yields null.
    /// </summary>
    protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
    {
        return (_client as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
    }

    /// <summary>
    /// Custom requests and quote subscriptions are silently dropped when no inner vendor exists.
    /// </summary>
    public override void SendCustomRequest(RequestParameters parameters)
    {
        _client?.SendCustomRequest(parameters);
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        _client?.SubscribeSymbol(parameters);
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        _client?.UnSubscribeSymbol(parameters);
    }

    /// <summary>
    /// History metadata and history loads return null without an inner vendor.
    /// </summary>
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => _client?.GetHistoryMetadata(cancelationToken);

    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => _client?.LoadHistory(requestParameters);
    /// <summary>
    /// Volume-analysis metadata and loads use no null check and throw NullReferenceException when
    /// called before a client exists.
    /// </summary>
    public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata() => _client.GetVolumeAnalysisMetadata();

    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(
        VolumeAnalysisByPeriodRequestParameters requestParameters) => _client.LoadVolumeAnalysis(requestParameters);

    /// <summary>
    /// Report metadata and report generation return null without an inner vendor.
    /// </summary>
    public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => _client?.GetReportsMetaData(token);

    public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => _client?.GenerateReport(reportRequestParameters);

    /// <summary>
    /// Trade and order history are forwarded as is; for the trading vendor, the loading flags set
    /// in Connect take part in these results.
    /// </summary>
    public override TradesHistoryMetadata GetTradesMetadata() => _client?.GetTradesMetadata();

    public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => _client?.GetTrades(parameters);

    public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) =>
        _client?.GetOrdersHistory(parameters);
}
