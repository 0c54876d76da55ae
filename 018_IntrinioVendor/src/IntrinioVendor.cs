/*
 * Connects the trading platform to the Intrinio market-data service through its SDK: it supplies
 * forex symbols, securities, indices and options, loads history, and streams quotes and level 2
 * books. Connect builds the API clients from the saved token, and OnConnected then starts two
 * polling loops that stop when Disconnect cancels them. Lookups share state: search and symbol
 * requests fill sets of index and forex ids and maps from ids to tickers and expirations.
 * LoadHistory, SubscribeSymbol and the option methods then read those sets and maps to pick the
 * API to call. A symbol's id must pass through those lookups before history, option or
 * subscription requests can route it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace IntrinioVendor
{
    /// <summary>
    /// Vendor implementation whose instance keeps the SDK clients, the routing sets and maps, and
    /// the cancellation source for the polling loops. Every public override catches and logs SDK
    /// exceptions and returns whatever it has built so far, usually an empty list or null, rather
    /// than letting the exception reach the platform.
    /// </summary>
    public sealed class IntrinioVendor : Vendor
    {
        /// <summary>
        /// SDK clients, created together in Connect from one shared configuration; they stay null
        /// until Connect succeeds, so any call before that throws inside the callers' try blocks
        /// and is only logged.
        /// </summary>
        private Intrinio.SDK.Api.StockExchangeApi _stockExchangeApi;
        private Intrinio.SDK.Api.SecurityApi _securityApi;
        private Intrinio.SDK.Api.IndexApi _indexApi;
        private Intrinio.SDK.Api.ForexApi _forexApi;
        private Intrinio.SDK.Api.OptionsApi _optionsApi;

        /// <summary>
        /// Forex pair codes recorded by GetSymbols; LoadHistory routes these ids to the forex price
        /// API, and SubscribeSymbol ignores them.
        /// </summary>
        private readonly HashSet<string> _subscribedForexSymbols;
        /// <summary>
        /// Security ids polled every 30 seconds for day-bar prices by ProcessQuoteSubscriptions.
        /// </summary>
        private readonly HashSet<string> _subscribedSecuritySymbols;
        /// <summary>
        /// Security ids polled every two minutes for five-level books by
        /// ProcessLevel2Subscriptions.
        /// </summary>
        private readonly HashSet<string> _subscribedSecurityOptionsSymbols;
        /// <summary>
        /// Replaced on every OnConnected; its token ends both polling loops when Disconnect cancels
        /// it.
        /// </summary>
        private CancellationTokenSource _cancellationTokenSource;

        /// <summary>
        /// Index ids recorded by SearchSymbols and GetNonFixedSymbol, so later calls can tell which
        /// index API owns an id; the last set holds composed option ids instead, which
        /// SubscribeSymbol adds and the 30-second loop polls.
        /// </summary>
        private readonly HashSet<string> _subscribedStockMarketIndexSymbols;
        private readonly HashSet<string> _subscribedEconomicIndexSymbols;
        private readonly HashSet<string> _subscribedSicIndexSymbols;
        private readonly HashSet<string> _subscribedIndexOptionsSymbols;

        /// <summary>
        /// Security id to ticker, filled by SearchSymbols and GetNonFixedSymbol; GetOptionSeries
        /// and GetStrikes return nothing for an underlier whose id is missing here, because the
        /// options API is queried by ticker.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> _securityIdTicket;
        /// <summary>
        /// These three maps are keyed by the composed option id from GetOptionName and hold the
        /// ticker, the expiration string and the Intrinio option id; SubscribeSymbol needs both the
        /// ticker and the expiration entries before it polls an option chain.
        /// </summary>
        private readonly ConcurrentDictionary<string, string> _optionIdTicket;
        private readonly ConcurrentDictionary<string, string> _optionIdExpiration;
        private readonly ConcurrentDictionary<string, string> _optionIdId;

        private const string VENDOR_NAME = "Intrinio";
        private const string TOKEN = "Token";
        /// <summary>
        /// Used both as the settings group that holds the token and as the group of every
        /// additional info item on symbols.
        /// </summary>
        private const string GENERAL = "#10.General";

        /// <summary>
        /// Static factory for the platform's vendor registry: it gives the vendor name, one default
        /// connection with its icon, and a single password setting named Token inside the General
        /// group, which Connect reads back by the same group and item path.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            var metaData = new VendorMetaData
            {
                VendorName = VENDOR_NAME,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(Assembly.GetExecutingAssembly(), VENDOR_NAME,
                        VENDOR_NAME, "Vendors/IntrinioVendor/IntrinioVendor/Resources/Images/intrinio.png")
                },
                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemGroup(GENERAL, new List<SettingItem>
                    {
                        new SettingItemPassword(TOKEN,
                            new PasswordHolder(string.Empty, true, string.Empty))
                    })
                }
            };

            return metaData;
        }

        /// <summary>
        /// Registers the folders of the platform core assembly and of this assembly as search paths
        /// for resolving dependencies, then links the two assemblies, before any instance is
        /// created; the SDK assembly used by every instance method must be found through these
        /// paths.
        /// </summary>
        static IntrinioVendor()
        {
            ResolveHandler.AddSearchPath(typeof(Core).Assembly.Location);
            ResolveHandler.AddSearchPath(typeof(IntrinioVendor).Assembly.Location);

            ResolveHandler.RegisterDependencyResolve(typeof(Core).Assembly, typeof(IntrinioVendor).Assembly);
        }

        /// <summary>
        /// Only builds empty collections; no network work is done until Connect.
        /// </summary>
        public IntrinioVendor()
        {
            _securityIdTicket = new ConcurrentDictionary<string, string>();
            _optionIdTicket = new ConcurrentDictionary<string, string>();
            _optionIdExpiration = new ConcurrentDictionary<string, string>();
            _optionIdId = new ConcurrentDictionary<string, string>();

            _subscribedStockMarketIndexSymbols = new HashSet<string>();
            _subscribedEconomicIndexSymbols = new HashSet<string>();
            _subscribedSicIndexSymbols = new HashSet<string>();
            _subscribedIndexOptionsSymbols = new HashSet<string>();

            _subscribedForexSymbols = new HashSet<string>();
            _subscribedSecuritySymbols = new HashSet<string>();
            _subscribedSecurityOptionsSymbols = new HashSet<string>();
        }

        /// <summary>
        /// Reads the token from the General group; a missing setting or an empty password fails the
        /// connection with a localized message. Otherwise it creates all five SDK clients with one
        /// configuration that carries the token as the api_key, and it reports success without
        /// contacting the server, so a wrong token first shows up as logged exceptions in later
        /// calls.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            string token = string.Empty;
            var tokenItem = connectRequestParameters.ConnectionSettings.GetItemByPath(GENERAL, TOKEN);

            // The setting is absent if the connection was saved without the General group, so the
            // token stays empty and the check below fails.
            if (tokenItem != null)
            {
                token = ((PasswordHolder)tokenItem.Value).Password;
            }

            if (string.IsNullOrEmpty(token))
                return ConnectionResult.CreateFail(loc._("Token must not be empty!", comment: "#30.Error"));

            // One configuration object is shared by all clients, so they all send the same key.
            var configuration = new Intrinio.SDK.Client.Configuration();
            configuration.AddApiKey("api_key", token);

            _stockExchangeApi = new Intrinio.SDK.Api.StockExchangeApi(configuration);
            _securityApi = new Intrinio.SDK.Api.SecurityApi(configuration);
            _indexApi = new Intrinio.SDK.Api.IndexApi(configuration);
            _forexApi = new Intrinio.SDK.Api.ForexApi(configuration);
            _optionsApi = new Intrinio.SDK.Api.OptionsApi(configuration);

            return ConnectionResult.CreateSuccess(string.Empty);
        }

        /// <summary>
        /// Runs after a successful Connect; it calls the base first and then starts the two polling
        /// loops on a fresh token source, so a reconnect gets loops tied to a new token.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            _cancellationTokenSource = new CancellationTokenSource();
            var cancelationToken = _cancellationTokenSource.Token;

            // The quote loop handles prices and option chains every 30 seconds; the level 2 loop
            // handles order books every two minutes. Passing the token to StartNew also prevents a
            // task from starting if it is cancelled first.
            Task.Factory.StartNew(() => ProcessQuoteSubscriptions(cancelationToken), cancelationToken);
            Task.Factory.StartNew(() => ProcessLevel2Subscriptions(cancelationToken), cancelationToken);
        }

        /// <summary>
        /// Cancels the polling loops before the base disconnect; the null check covers a Disconnect
        /// that comes before OnConnected ever ran.
        /// </summary>
        public override void Disconnect()
        {
            _cancellationTokenSource?.Cancel();
            base.Disconnect();
        }

        /// <summary>
        /// Always reports success with a fixed 30-second ping time and does not contact the server.
        /// </summary>
        public override PingResult Ping()
        {
            var result = new PingResult
            {
                State = PingEnum.Success,
                PingTime = TimeSpan.FromSeconds(30)
            };
            return result;
        }

        /// <summary>
        /// Builds one asset per forex currency, using the currency code as both id and name, with a
        /// 0.01 minimum change. Forex symbols from GetSymbols refer to these codes through their
        /// base and quote currency ids.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            var result = new List<MessageAsset>();

            try
            {
                // A failure here is logged and the assets collected so far are returned, which is
                // an empty list if the request itself fails.
                var currencies = _forexApi.GetForexCurrencies();

                foreach (var currency in currencies.Currencies)
                {
                    result.Add(new MessageAsset
                    {
                        Id = currency.Code,
                        Name = currency.Code,
                        Description = currency.Name,
                        MinimumChange = 0.01
                    });
                }

            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return result;
        }

        /// <summary>
        /// Returns a single rule named Check rules set to false.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>()
            {
                new MessageRule
                {
                    Name = "Check rules",
                    Value = false
                }
            };
        }

        /// <summary>
        /// Offers market, limit and stop orders, each only with Day time in force.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            var result = new List<OrderType>();

            result.Add(new MarketOrderType(TimeInForce.Day));
            result.Add( new LimitOrderType(TimeInForce.Day));
            result.Add(new StopOrderType(TimeInForce.Day));

            return result;
        }

        public override bool AllowNonFixedList => true;

        /// <summary>
        /// All symbols share this one exchange entry with id fake, named after the vendor.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return new List<MessageExchange>
            {
                new MessageExchange
                {
                    Id = "fake",
                    ExchangeName = VENDOR_NAME
                }
            };
        }

        /// <summary>
        /// Returns every forex pair as a fixed symbol and records each pair code in the forex set,
        /// which is how LoadHistory and SubscribeSymbol later recognize forex ids. Bid is the
        /// history type, which matches the bid and ask bars that LoadHistory builds for forex.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            var result = new List<MessageSymbol>();

            try
            {
                var forexPairs = _forexApi.GetForexPairs();

                foreach (var pair in forexPairs.Pairs)
                {
                    _subscribedForexSymbols.Add(pair.Code);

                    result.Add(new MessageSymbol(pair.Code)
                    {
                        Name = pair.Code,
                        Description = SymbolDefaultDescriptions
                            .GetDefaultDescription(pair.Code),
                        SymbolType = SymbolType.Forex,
                        QuotingCurrencyAssetID = pair.QuoteCurrency,
                        ProductAssetId = pair.BaseCurrency,
                        HistoryType = HistoryType.Bid,
                        VariableTickList = new List<VariableTick>
                        {
                            new VariableTick(0.00001, 1)
                        }
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return result;
        }

        /// <summary>
        /// Runs four independent searches with the same filter text: securities, then stock market,
        /// economic and SIC indices. Each has its own try, so one failing API does not drop the
        /// others' results, and the list can hold up to four times the limit.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();

            // Applied per search, so with 100 the combined result can reach 400 entries.
            int searchLimit = 100;

            try
            {
                var response = _securityApi.SearchSecurities(requestParameters.FilterName, searchLimit);

                foreach (var securitySummary in response.Securities)
                {
                    // Caching the ticker here is what lets GetOptionSeries and GetStrikes work
                    // later for a security found by search.
                    _securityIdTicket[securitySummary.Id] = securitySummary.Ticker;

                    result.Add(new MessageSymbolInfo(securitySummary.Id)
                    {
                        Name = securitySummary.Ticker,
                        Description = securitySummary.Name,
                        SymbolType = GetSymbolType(securitySummary.Code),
                        HistoryType = HistoryType.Last,
                        AvailableOptions = AvailableDerivatives.Never
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            // Index ids go into their own set before being returned, so GetNonFixedSymbol and
            // LoadHistory can send the same id to the matching index API.
            try
            {
                var response = _indexApi.SearchStockMarketsIndices(requestParameters.FilterName, searchLimit);

                foreach (var stockMarketIndexSummary in response.Indices)
                {
                    _subscribedStockMarketIndexSymbols!.Add(stockMarketIndexSummary.Id);

                    result.Add(new MessageSymbolInfo(stockMarketIndexSummary.Id)
                    {
                        Name = stockMarketIndexSummary.Symbol,
                        Description = stockMarketIndexSummary.Name,
                        SymbolType = SymbolType.Indexes,
                        HistoryType = HistoryType.Last
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            try
            {
                var response = _indexApi.SearchEconomicIndices(requestParameters.FilterName, searchLimit);

                foreach (var economicIndexSummary in response.Indices)
                {
                    _subscribedEconomicIndexSymbols!.Add(economicIndexSummary.Id);

                    result.Add(new MessageSymbolInfo(economicIndexSummary.Id)
                    {
                        Name = economicIndexSummary.Symbol,
                        Description = economicIndexSummary.Name,
                        SymbolType = SymbolType.Indexes,
                        HistoryType = HistoryType.Last
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            try
            {
                var response = _indexApi.SearchSicIndices(requestParameters.FilterName, searchLimit);

                foreach (var sicIndexSummary in response.Indices)
                {
                    _subscribedSicIndexSymbols!.Add(sicIndexSummary.Id);

                    result.Add(new MessageSymbolInfo(sicIndexSummary.Id)
                    {
                        Name = sicIndexSummary.Symbol,
                        Description = sicIndexSummary.Name,
                        SymbolType = SymbolType.Indexes,
                        HistoryType = HistoryType.Last
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return result;
        }

        /// <summary>
        /// Resolves an id to a full symbol by trying, in order, stock market index, economic index
        /// and SIC index (only when the id sits in that set), then security, then option. An index
        /// branch that throws is logged and falls through to the next checks, while a null response
        /// returns null at once. An option id has the four-part form built by GetOptionName and is
        /// reached only after the security lookup throws for it.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            // Index branches run only for ids that a search has already recorded, so an index
            // never found by SearchSymbols goes straight to the security lookup.
            if (_subscribedStockMarketIndexSymbols.Contains(requestParameters.SymbolId))
            {
                try
                {
                    var response = _indexApi.GetStockMarketIndexById(requestParameters.SymbolId);

                    if (response == null)
                        return null;

                    _subscribedStockMarketIndexSymbols!.Add(response.Id);
                    var symbol = new MessageSymbol(response.Id)
                    {
                        Name = response.Symbol,
                        Description = response.Name,
                        SymbolType = SymbolType.Indexes,
                        VariableTickList = new List<VariableTick> { new VariableTick(0.01, 1) }
                    };

                    // The three items share sort index 100, so their order among themselves is
                    // left to the platform.
                    symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Update frequency",
                        NameKey = loc.key("Update frequency"),
                        ToolTipKey = loc.key("HTML_UpdateFrequency"),
                        DataType = ComparingType.String,
                        Value = response.UpdateFrequency,
                        SortIndex = 100
                    });

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Continent",
                        NameKey = loc.key("Continent"),
                        ToolTipKey = loc.key("HTML_Continent"),
                        DataType = ComparingType.String,
                        Value = response.Continent,
                        SortIndex = 100
                    });

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Country",
                        NameKey = loc.key("Country"),
                        ToolTipKey = loc.key("HTML_Country"),
                        DataType = ComparingType.String,
                        Value = response.Country,
                        SortIndex = 100
                    });

                    return symbol;
                }
                catch (Exception exception)
                {
                    // Logging only; control continues to the economic, SIC and security checks
                    // with the same id.
                    Core.Instance.Loggers.Log(exception);
                }
            }

            // Same construction as the stock market branch, using the economic index API.
            if (_subscribedEconomicIndexSymbols.Contains(requestParameters.SymbolId))
            {
                try
                {
                    var response = _indexApi.GetEconomicIndexById(requestParameters.SymbolId);

                    if (response == null)
                        return null;

                    _subscribedEconomicIndexSymbols!.Add(response.Id);

                    var symbol = new MessageSymbol(response.Id)
                    {
                        Name = response.Symbol,
                        Description = response.Name,
                        SymbolType = SymbolType.Indexes,
                        VariableTickList = new List<VariableTick> { new VariableTick(0.01, 1) }
                    };

                    symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Update frequency",
                        NameKey = loc.key("Update frequency"),
                        ToolTipKey = loc.key("HTML_UpdateFrequency"),
                        DataType = ComparingType.String,
                        Value = response.UpdateFrequency,
                        SortIndex = 100
                    });

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Continent",
                        NameKey = loc.key("Continent"),
                        ToolTipKey = loc.key("HTML_Continent"),
                        DataType = ComparingType.String,
                        Value = response.Continent,
                        SortIndex = 100
                    });

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Country",
                        NameKey = loc.key("Country"),
                        ToolTipKey = loc.key("HTML_Country"),
                        DataType = ComparingType.String,
                        Value = response.Country,
                        SortIndex = 100
                    });

                    return symbol;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }

            // SIC indices carry only continent and country; no update frequency item is added.
            if (_subscribedSicIndexSymbols.Contains(requestParameters.SymbolId))
            {
                try
                {
                    var response = _indexApi.GetSicIndexById(requestParameters.SymbolId);

                    if (response == null)
                        return null;

                    _subscribedSicIndexSymbols!.Add(response.Id);

                    var symbol = new MessageSymbol(response.Id)
                    {
                        Name = response.Symbol,
                        Description = response.Name,
                        SymbolType = SymbolType.Indexes,
                        VariableTickList = new List<VariableTick> { new VariableTick(0.01, 1) }
                    };

                    symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Continent",
                        NameKey = loc.key("Continent"),
                        ToolTipKey = loc.key("HTML_Continent"),
                        DataType = ComparingType.String,
                        Value = response.Continent,
                        SortIndex = 100
                    });

                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Country",
                        NameKey = loc.key("Country"),
                        ToolTipKey = loc.key("HTML_Country"),
                        DataType = ComparingType.String,
                        Value = response.Country,
                        SortIndex = 100
                    });

                    return symbol;
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }

            // Security branch: any id that was not resolved as an index reaches here, including
            // option ids, for which the API call is expected to throw and send control to the
            // option branch below.
            try
            {
                var response = _securityApi.GetSecurityById(requestParameters.SymbolId);

                // A null security returns null and skips the option attempt.
                if (response == null)
                    return null;

                _securityIdTicket[response.Id] = response.Ticker;

                var symbol = new MessageSymbol(response.Id)
                {
                    Name = response.Ticker,
                    Description = response.Name,
                    SymbolType = GetSymbolType(response.Code),
                    QuotingCurrencyAssetID = response.Currency,
                    QuotingType = SymbolQuotingType.Money
                };

                // A missing round lot size defaults to 1; otherwise, for example, a round lot of
                // 100 gives a lot size of 100.0.
                decimal? lotSize = response.RoundLotSize;
                symbol.LotSize = lotSize == null ? 1 : (double)(decimal)lotSize;

                symbol.HistoryType = HistoryType.Last;
                symbol.VariableTickList = new List<VariableTick> { new VariableTick(0.01, 1) };
                symbol.AvailableOptions = AvailableDerivatives.Never;

                symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>();

                // Only present fields get a sort index, so each added item takes the next number:
                // if only FIGI and CIK are present they get 100 and 101, in the fixed order of the
                // checks below.
                int sortIndex = 100;

                if (!String.IsNullOrEmpty(response.ShareClass))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Share class",
                        NameKey = loc.key("Share class"),
                        ToolTipKey = loc.key("HTML_ShareClass"),
                        DataType = ComparingType.String,
                        Value = response.ShareClass,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.ExchangeTicker))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Exchange ticker",
                        NameKey = loc.key("Exchange ticker"),
                        ToolTipKey = loc.key("HTML_ExchangeTicker"),
                        DataType = ComparingType.String,
                        Value = response.ExchangeTicker,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.CompositeTicker))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Composite ticker",
                        NameKey = loc.key("Composite ticker"),
                        ToolTipKey = loc.key("HTML_CompositeTicker"),
                        DataType = ComparingType.String,
                        Value = response.CompositeTicker,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.Figi))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "FIGI",
                        NameKey = loc.key("FIGI"),
                        ToolTipKey = loc.key("HTML_FIGI"),
                        DataType = ComparingType.String,
                        Value = response.Figi,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.CompositeFigi))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Composite FIGI",
                        NameKey = loc.key("Composite FIGI"),
                        ToolTipKey = loc.key("HTML_CompositeFIGI"),
                        DataType = ComparingType.String,
                        Value = response.CompositeFigi,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.ShareClassFigi))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "Share class FIGI",
                        NameKey = loc.key("Share class FIGI"),
                        ToolTipKey = loc.key("HTML_ShareClassFIGI"),
                        DataType = ComparingType.String,
                        Value = response.ShareClassFigi,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.FigiUniqueid))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "FIGI unique ID",
                        NameKey = loc.key("FIGI unique ID"),
                        ToolTipKey = loc.key("HTML_FIGIUniqueID"),
                        DataType = ComparingType.String,
                        Value = response.FigiUniqueid,
                        SortIndex = sortIndex++
                    });
                }

                if (!String.IsNullOrEmpty(response.Cik))
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                        GroupInfo = GENERAL,
                        Id = "CIK",
                        NameKey = loc.key("CIK"),
                        ToolTipKey = loc.key("HTML_CIK"),
                        DataType = ComparingType.String,
                        Value = response.Cik,
                        SortIndex = sortIndex++
                    });
                }

                // An item is added only when the flag is true; false and null both add nothing.
                if (response.Delisted != null)
                {
                    if (response.Delisted.Value)
                    {
                        symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                        {
                            GroupInfo = GENERAL,
                            Id = "Delisted",
                            NameKey = loc.key("Delisted"),
                            DataType = ComparingType.String,
                            Value = "Delisted",
                            SortIndex = sortIndex++
                        });
                    }
                }

                return symbol;
            }
            catch (Exception exception)
            {
                // Logging only; the id is then tried as a four-part option id.
                Core.Instance.Loggers.Log(exception);
            }

            try
            {
                // Expects ticker@expiration@strike@type as composed by GetOptionName; fewer than
                // four parts returns null.
                var idArray = requestParameters.SymbolId.Split('@');

                if (idArray.Length < 4)
                    return null;

                 // The first part is looked up as a security, and its id becomes the underlier and
                 // gets its ticker cached for later option calls.
                 var response = _securityApi.GetSecurityById(idArray[0]);

                if (response == null)
                    return null;

                var underlierId = response.Id;
                _securityIdTicket[underlierId] = response.Ticker;

                // Strike parsing uses the current culture; a text that fails to parse throws and
                // is logged, and the method returns null.
                decimal strike = decimal.Parse(idArray[2]);
                var optionType = idArray[3];

                // Fetches up to 100 options of this type and expiration for the ticker and keeps
                // the first with exactly the same strike; with no match the method returns null.
                var responseOption = _optionsApi.GetOptions(response.Ticker, optionType, null, null, null, idArray[1], null, null, 100)
                    .Options!.FirstOrDefault(l => l.Strike == strike);

                if (responseOption == null)
                    return null;

                // The id is rebuilt from the response, so it can differ from the requested id when
                // the API formats fields differently, and the caches are keyed by the rebuilt id.
                var id = GetOptionName(responseOption);

                // Filling the three maps lets SubscribeSymbol later poll this option's chain.
                _optionIdTicket[id] = responseOption.Ticker;
                _optionIdExpiration[id] = responseOption.Expiration;
                _optionIdId[id] = responseOption.Id;

                return new MessageSymbol(id)
                {
                    Name = responseOption.Code,
                    SymbolType = SymbolType.Options,
                    HistoryType = HistoryType.Last,
                    UnderlierId = underlierId,
                    ExpirationDate = DateTime.Parse(responseOption.Expiration),
                    StrikePrice = (double)responseOption.Strike!.Value,
                    OptionType = responseOption.Type == "call" ? OptionType.Call : OptionType.Put
                };
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            // Reached only when both the security and the option attempts threw.
            return null;
        }

        /// <summary>
        /// Lists one series per expiration date for an underlier whose ticker is cached; without a
        /// cached ticker the result is empty and no request is made.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            var result = new List<MessageOptionSerie>();

            if (!_securityIdTicket.TryGetValue(requestParameters.UnderlierId, out string ticker))
            {
                return result;
            }

            try
            {
                var response = _optionsApi.GetOptionsExpirations(ticker);

                foreach (var expiration in response.Expirations!)
                {
                    // The series id is the underlier id, an @ and the expiration text as returned
                    // by the API.
                    result.Add(new MessageOptionSerie
                    {
                        Id = requestParameters.UnderlierId + "@" + expiration,
                        UnderlierId = requestParameters.UnderlierId,
                        ExpirationDate = DateTime.Parse(expiration)
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return result;
        }

        /// <summary>
        /// Returns up to 100 options of both types for the underlier's ticker and the requested
        /// expiration, which is sent in yyyy-MM-dd form. An empty option type is passed so neither
        /// calls nor puts are filtered out.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            var result = new List<MessageSymbolInfo>();

            if (!_securityIdTicket.TryGetValue(requestParameters.UnderlierId, out string ticker))
            {
                return result;
            }

            try
            {
                var response = _optionsApi.GetOptions(
                    ticker,
                    string.Empty,
                    null,
                    null,
                    null,
                    requestParameters.ExpirationDate.ToString("yyyy-MM-dd"),
                    null,
                    null,
                    100);

                foreach (var responseOption in response.Options!)
                {
                    // Each option gets the composed id, and the three maps are filled so a later
                    // SubscribeSymbol on this id can poll the chain.
                    var id = GetOptionName(responseOption);

                    // Here the cached ticker is the underlier's ticker, which is what
                    // SendIntrinioOptionQuote passes to the chain request.
                    _optionIdTicket[id] = ticker;
                    _optionIdExpiration[id] = responseOption.Expiration;
                    _optionIdId[id] = responseOption.Id;

                    result.Add(new MessageSymbolInfo(id)
                    {
                        Name = responseOption.Code,
                        SymbolType = SymbolType.Options,
                        HistoryType = HistoryType.Last,
                        UnderlierId = requestParameters.UnderlierId,
                        ExpirationDate = DateTime.Parse(responseOption.Expiration),
                        StrikePrice = (double)responseOption.Strike!.Value,
                        OptionType = responseOption.Type == "call" ? OptionType.Call : OptionType.Put
                    });
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return result;
        }

        /// <summary>
        /// Maps a security type code from the API to the platform's symbol type; codes not listed,
        /// including null, become Unknown.
        /// </summary>
        private static SymbolType GetSymbolType(string code)
        {
            switch (code)
            {
                case "EQS":
                case "DR":
                case "OEH":
                case "ETC":
                case "NYS":
                case "TV":
                case "CEF":
                case "PFD":
                case "ETF":
                case "ETN":
                case "INV":
                case "ETD":
                    return SymbolType.Equities;
                case "TEV":
                case "CNI":
                case "CES":
                    return SymbolType.Equities;
                case "BOND":
                case "MBS":
                case "PFA":
                case "ABS":
                case "ADS":
                case "CBO":
                case "CLO":
                case "CDO":
                case "TRS":
                    return SymbolType.Bonds;
                case "MPT":
                case "WAR":
                case "ADRW":
                case "XI":
                case "RI":
                    return SymbolType.Indexes;
                default:
                    return SymbolType.Unknown;
            }
        }

        /// <summary>
        /// Builds the option id as ticker@expiration@strike@type. The same format is split back
        /// into four parts in GetNonFixedSymbol and compared against chain entries in
        /// SendIntrinioOptionQuote, so all three must stay in step.
        /// </summary>
        private static string GetOptionName(Intrinio.SDK.Model.Option responseOption)
        {
            return $"{responseOption.Ticker}@{responseOption.Expiration}@{responseOption.Strike}@{responseOption.Type}";
        }

        /// <summary>
        /// Declares tick and time aggregations, the time periods from one minute to one year
        /// including a three-month period, Last, Bid and Ask for time bars, and only Last for
        /// ticks; the GetXTimeValue helpers below must map every period listed here for the request
        /// to return data.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var result = new HistoryMetadata();

            result.AllowedAggregations = new[] { nameof(HistoryAggregationTime), nameof(HistoryAggregationTick) };
            result.AllowedPeriodsHistoryAggregationTime =
                new[]
                {
                    Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR2, Period.HOUR3, Period.HOUR4, Period.HOUR6, Period.HOUR8, Period.DAY1, Period.WEEK1, Period.MONTH1, new Period(BasePeriod.Month, 3), Period.YEAR1
                };

            result.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last, HistoryType.Bid, HistoryType.Ask };
            result.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last };

            return result;
        }

        /// <summary>
        /// Routes by id: stock market indices recorded by search take the index path, forex pairs
        /// from GetSymbols take the forex path, and every other id is treated as a security and
        /// split by aggregation. Each path logs an SDK failure and passes it to
        /// LoadHistoryException, then returns the items built before the failure.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();

            // Stock market index history supports only tick aggregation with Last; any other
            // request returns an empty list.
            if (_subscribedStockMarketIndexSymbols.Contains(requestParameters.SymbolId))
            {
                var aggregationTick = requestParameters.Aggregation as HistoryAggregationTick;

                if (aggregationTick == null)
                    return result;

                if (aggregationTick.HistoryType != HistoryType.Last)
                    return result;

                // The range in ticks, capped at int.MaxValue, becomes the page size: a one-second
                // range gives 10,000,000, while a one-day range of 864,000,000,000 ticks is capped
                // to 2,147,483,647.
                int count = (int)Math.Min((requestParameters.ToTime - requestParameters.FromTime).Ticks, int.MaxValue);

                try
                {
                    var response = _indexApi.GetStockMarketIndexHistoricalData(
                        requestParameters.SymbolId,
                        "close_price",
                        string.Empty,
                        requestParameters.FromTime,
                        requestParameters.ToTime,
                        "desc",
                        count);

                    // Points without a value are skipped, and the date of each point becomes the
                    // item time.
                    foreach (var data in response.HistoricalData)
                    {
                        if (data.Value == null)
                            continue;

                        result.Add(new HistoryItemLast
                        {
                            TicksLeft = data.Date!.Value.Ticks,
                            Price = (double)data.Value.Value
                        });
                    }
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                    LoadHistoryException(exception);
                }

                return result;
            }

            // Forex history supports only time aggregation and a period that GetForexTimeValue
            // maps; anything else returns empty.
            if (_subscribedForexSymbols.Contains(requestParameters.SymbolId))
            {
                var aggregationTime = requestParameters.Aggregation as HistoryAggregationTime;

                if (aggregationTime == null)
                    return result;

                // The number of bars expected in the range: a three-hour range at five minutes is
                // 10,800 seconds divided by 300, giving 36; a partial last bar rounds up.
                int count = (int)Math.Ceiling((double)(requestParameters.ToTime - requestParameters.FromTime).Ticks / aggregationTime.Period.Ticks);

                string unit = GetForexTimeValue(aggregationTime.Period);

                if (unit == null)
                    return result;

                try
                {
                    var response = _forexApi.GetForexPrices(
                        requestParameters.SymbolId,
                        unit,
                        "asc",
                        requestParameters.FromTime,
                        requestParameters.FromTime.ToString("yyyy-MM-dd HH:mm:ss"),
                        requestParameters.ToTime,
                        requestParameters.ToTime.ToString("yyyy-MM-dd HH:mm:ss"),
                        count,
                        string.Empty);

                    // Only Bid and Ask build bars, from the matching bid or ask open, high, low
                    // and close fields; a Last request passes the checks above but adds nothing.
                    var historyType = aggregationTime.HistoryType;
                    switch (historyType)
                    {
                        case HistoryType.Bid:

                            foreach (var price in response.Prices!)
                            {
                                var occurredAt = DateTime.Parse(price.OccurredAt!);

                                result.Add(new HistoryItemBar
                                {
                                    TicksLeft = occurredAt.Ticks,
                                    Open = (double)price.OpenBid!,
                                    High = (double)price.HighBid!,
                                    Low = (double)price.LowBid!,
                                    Close = (double)price.CloseBid!,
                                    Ticks = (long)price.TotalTicks!
                                });
                            }

                            break;

                        case HistoryType.Ask:

                            foreach (var price in response.Prices!)
                            {
                                var occurredAt = DateTime.Parse(price.OccurredAt!);

                                result.Add(new HistoryItemBar
                                {
                                    TicksLeft = occurredAt.Ticks,
                                    Open = (double)price.OpenAsk!,
                                    High = (double)price.HighAsk!,
                                    Low = (double)price.LowAsk!,
                                    Close = (double)price.CloseAsk!,
                                    Ticks = (long)price.TotalTicks!
                                });
                            }

                            break;
                    }

                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                    LoadHistoryException(exception);
                }

                return result;
            }

            // Security history, split by aggregation type; aggregations of any other type fall out
            // of the switch and return an empty list.
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick aggregationTick:

                    try
                    {
                        if (aggregationTick.HistoryType != HistoryType.Last)
                            return result;

                        // Same capped range-in-ticks count as the stock index path, used as the
                        // trade page size.
                        int count = (int)Math.Min((requestParameters.ToTime - requestParameters.FromTime).Ticks, int.MaxValue);

                        // Trades are requested sorted by timestamp, and each trade becomes a Last
                        // item with its price and size; a trade missing any of these throws, and
                        // the whole request ends in the catch.
                        var response = _securityApi.GetSecurityTradesBySymbol(requestParameters.SymbolId, "timestamp", requestParameters.FromTime, null, requestParameters.ToTime, null, null, null, count, null, null);
                        result.AddRange(response.Trades!.Select(l => new HistoryItemLast()
                        {
                            TicksLeft = (long)l.Timestamp!.Value.Ticks,
                            Price = (double)l.Price!.Value,
                            Volume = (double)l.Size!.Value
                        }));
                    }
                    catch (Exception exception)
                    {
                        Core.Instance.Loggers.Log(exception);
                        LoadHistoryException(exception);
                    }

                    break;

                case HistoryAggregationTime aggregationTime:

                    // Security bars support only Last; Bid or Ask returns empty.
                    if (aggregationTime.HistoryType != HistoryType.Last)
                        return result;

                    // Bar count for the range, rounded up as in the forex path.
                    int count_ = (int)Math.Ceiling((double)(requestParameters.ToTime - requestParameters.FromTime).Ticks / aggregationTime.Period.Ticks);

                    // Periods shorter than a day use intraday interval prices, and longer ones use
                    // the daily-or-coarser stock price endpoint.
                    if (aggregationTime.Period < Period.DAY1)
                    {
                        try
                        {
                            // A period such as MIN5 becomes 5minute; day-based and longer periods
                            // never reach here.
                            string unit = GetTimeValue(aggregationTime.Period);

                            if (unit == null)
                                return result;

                            var response = _securityApi.GetSecurityIntervalPrices(
                                requestParameters.SymbolId,
                                unit,
                                null,
                                requestParameters.FromTime,
                                null,
                                requestParameters.ToTime,
                                null,
                                null,
                                count_,
                                null,
                                null,
                                null);

                            // A missing volume counts as 0, while a missing time or price throws
                            // and ends the request.
                            foreach (var item in response.Intervals!)
                            {
                                result.Add(new HistoryItemBar
                                {
                                    TicksLeft = item.Time!.Value.Ticks,
                                    Open = (double)item.Open!.Value,
                                    Close = (double)item.Close!.Value,
                                    High = (double)item.High!.Value,
                                    Low = (double)item.Low!.Value,
                                    Volume = (double)(item.Volume ?? 0)
                                });
                            }
                        }
                        catch (Exception exception)
                        {
                            Core.Instance.Loggers.Log(exception);
                            LoadHistoryException(exception);
                        }

                        return result;
                    }

                    try
                    {
                        // Only day, week, month, quarter and year periods map; any other period
                        // returns empty.
                        string unit = GetSecurityTimeValue(aggregationTime.Period);

                        if (unit == null)
                            return result;

                        var response = _securityApi.GetSecurityStockPrices(requestParameters.SymbolId, requestParameters.FromTime, requestParameters.ToTime,
                            unit, count_);

                        foreach (var item in response.StockPrices!)
                        {
                            result.Add(new HistoryItemBar
                            {
                                TicksLeft = item.Date!.Value.Ticks,
                                Open = (double)item.Open!.Value,
                                Close = (double)item.Close!.Value,
                                High = (double)item.High!.Value,
                                Low = (double)item.Low!.Value,
                                Volume = (double)(item.Volume ?? 0)
                            });
                        }
                    }
                    catch (Exception exception)
                    {
                        Core.Instance.Loggers.Log(exception);
                        LoadHistoryException(exception);
                    }

                    break;
            }

            return result;
        }

        /// <summary>
        /// Builds an interval text from the multiplier and a minute or hour unit: HOUR4 gives
        /// 4hour. Any other base period gives null, which the caller turns into an empty result.
        /// </summary>
        private static string? GetTimeValue(Period period)
        {
            var unit = period.BasePeriod switch
            {
                BasePeriod.Minute => "minute",
                BasePeriod.Hour => "hour",
                _ => null
            };

            if (string.IsNullOrEmpty(unit))
            {
                return null;
            }

            return $"{period.PeriodMultiplier}{unit}";
        }

        /// <summary>
        /// Maps only the five periods compared here; a multiple such as two days returns null.
        /// </summary>
        private static string? GetSecurityTimeValue(Period period)
        {
            if (period == Period.DAY1)
                return "daily";

            if (period == Period.WEEK1)
                return "weekly";

            if (period == Period.MONTH1)
                return "monthly";

            if (period == new Period(BasePeriod.Month, 3))
                return "quarterly";

            if (period == Period.YEAR1)
                return "yearly";

            return null;
        }

        /// <summary>
        /// Maps the listed minute, hour, day, week and month periods to short codes; the
        /// three-month and yearly periods offered in the metadata return null, so forex history for
        /// them is empty.
        /// </summary>
        private static string? GetForexTimeValue(Period period)
        {
            if (period == Period.MIN1)
                return "1m";

            if (period == Period.MIN5)
                return "5m";

            if (period == Period.MIN15)
                return "15m";

            if (period == Period.MIN30)
                return "30m";

            if (period == Period.HOUR1)
                return "1h";

            if (period == Period.HOUR2)
                return "2h";

            if (period == Period.HOUR3)
                return "3h";

            if (period == Period.HOUR4)
                return "4h";

            if (period == Period.HOUR6)
                return "6h";

            if (period == Period.HOUR8)
                return "8h";

            if (period == Period.DAY1)
                return "1d";

            if (period == Period.WEEK1)
                return "1w";

            if (period == Period.MONTH1)
                return "1mo";

            return null;
        }

        /// <summary>
        /// Turns an SDK error into a refused deal ticket shown to the user: it takes the exception
        /// message from the first { to the end and deserializes that text as a server error.
        /// </summary>
        private void LoadHistoryException(Exception exception)
        {
            var text = exception.Message;
            var start = text.IndexOf('{');

            // Messages without a brace are only logged by the caller and produce no ticket.
            if (start < 0)
                return;

            text = text.Substring(start, text.Length - start);

            if(!string.IsNullOrEmpty(text))
            {
                // If the text is not valid JSON for that type, the deserializer throws here,
                // outside the caller's catch.
                var error = JsonConvert.DeserializeObject<ServerErrorResponse>(text);
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(error.Error));
            }
        }

        /// <summary>
        /// Forex pairs and stock market indices get no live quotes. An option id with a cached
        /// ticker and expiration is added to the option set and its chain is sent at once. Any
        /// other id counts as a security: a level 2 request sends a book at once and joins the
        /// two-minute loop, and other requests send a day bar and join the 30-second loop.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (_subscribedForexSymbols.Contains(parameters.SymbolId))
                return;

            if (_subscribedStockMarketIndexSymbols.Contains(parameters.SymbolId))
                return;

            // Requires both the ticker and the expiration; an option known only partly is ignored
            // rather than treated as a security.
            if (_optionIdTicket.TryGetValue(parameters.SymbolId, out string ticker))
            {
                if (!_optionIdExpiration.TryGetValue(parameters.SymbolId, out var expiration))
                    return;

                _subscribedIndexOptionsSymbols.Add(parameters.SymbolId);
                SendIntrinioOptionQuote(ticker, expiration);
                return;
            }

            if (parameters.SubscribeType == SubscribeQuoteType.Level2)
            {
                SendIntrinioRealtimeSecurityOption(parameters.SymbolId);
                _subscribedSecurityOptionsSymbols.Add(parameters.SymbolId);
            }
            else
            {
                SendIntrinioRealtimeSecurityStockPrice(parameters.SymbolId);
                _subscribedSecuritySymbols.Add(parameters.SymbolId);
            }
        }

        /// <summary>
        /// Removes the id from every polled set, whatever type was subscribed; removing an absent
        /// id does nothing, so the loops simply stop sending for it.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            _subscribedIndexOptionsSymbols.Remove(parameters.SymbolId);
            _subscribedSecurityOptionsSymbols.Remove(parameters.SymbolId);
            _subscribedSecuritySymbols.Remove(parameters.SymbolId);
        }

        /// <summary>
        /// Every 30 seconds, sends a day bar for each subscribed security and a chain for each
        /// subscribed option. Cancellation is checked before each symbol, and the delay's Wait
        /// throws once the token is cancelled, which ends the task.
        /// </summary>
        private void ProcessQuoteSubscriptions(CancellationToken cancellationToken)
        {
            while (true)
            {
                if (cancellationToken.IsCancellationRequested)
                    return;

                // Copies the set to an array so subscription changes made between iterations do
                // not affect the enumeration in progress.
                foreach (string symbol in _subscribedSecuritySymbols.ToArray())
                {
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    SendIntrinioRealtimeSecurityStockPrice(symbol);
                }

                foreach (string symbol in _subscribedIndexOptionsSymbols.ToArray())
                {
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    // Each subscribed option triggers its own chain request, so two options on the
                    // same ticker and expiration fetch the same chain twice, each push filtered to
                    // the subscribed ids.
                    if (_optionIdTicket.TryGetValue(symbol, out var ticker) && _optionIdExpiration.TryGetValue(symbol, out var expiration))
                        SendIntrinioOptionQuote(ticker, expiration);
                }

                Task.Delay(TimeSpan.FromSeconds(30), cancellationToken).Wait(cancellationToken);
            }
        }

        /// <summary>
        /// Every two minutes, sends a five-level book for each level 2 security; it stops the same
        /// way as the quote loop.
        /// </summary>
        private void ProcessLevel2Subscriptions(CancellationToken cancellationToken)
        {
            while (true)
            {
                if (cancellationToken.IsCancellationRequested)
                    return;

                foreach (string symbol in _subscribedSecurityOptionsSymbols.ToArray())
                {
                    if (cancellationToken.IsCancellationRequested)
                        return;

                    SendIntrinioRealtimeSecurityOption(symbol);
                }

                Task.Delay(TimeSpan.FromMinutes(2), cancellationToken).Wait(cancellationToken);
            }
        }
 
        /// <summary>
        /// Fetches up to 100 chain entries for one ticker and expiration and pushes a day bar for
        /// each entry whose composed id is subscribed. A missing price field in any entry throws,
        /// and the remaining entries of that chain are skipped until the next poll.
        /// </summary>
        private void SendIntrinioOptionQuote(string ticker, string expiration)
        {
            try
            {
                // The chain is filtered only by ticker and expiration, so entries for other
                // strikes are fetched and then dropped by the check below.
                var response = _optionsApi.GetOptionsChain(ticker, expiration, null, null, null, null, null, null, 100);

                foreach (var data in response.Chain!)
                {
                    var id = GetOptionName(data.Option);

                    if (!_subscribedIndexOptionsSymbols.Contains(id))
                        continue;

                    var dayBar = new DayBar(id, Core.Instance.TimeUtils.DateTimeUtcNow)
                    {
                        Ask = (double)data.Price.CloseAsk!,
                        Bid = (double)data.Price.CloseBid!,
                        Last = (double)data.Price.Close!,
                        OpenInterest = (double)data.Price.OpenInterest!,
                        Volume = (double)data.Price.Volume!,
                        Trades = (long)data.Price.Trades!,
                    }; 

                    PushMessage(dayBar);
                }
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Pushes one day bar from the realtime price; each missing field becomes NaN instead of
        /// zero, and the bar time is the server's update time or the current UTC time when that is
        /// absent.
        /// </summary>
        private void SendIntrinioRealtimeSecurityStockPrice(string symbol)
        {
            try
            {
                var response = _securityApi.GetSecurityRealtimePrice(symbol);
                var dayBar = new DayBar(symbol, response.UpdatedOn ?? Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    Last = (double?)response.LastPrice ?? double.NaN,
                    Bid = (double?)response.BidPrice ?? double.NaN,
                    BidSize = (double?)response.BidSize ?? double.NaN,
                    Ask = (double?)response.AskPrice ?? double.NaN,
                    AskSize = (double?)response.AskSize ?? double.NaN,
                    Open = (double?)response.OpenPrice ?? double.NaN,
                    High = (double?)response.HighPrice ?? double.NaN,
                    Low = (double?)response.LowPrice ?? double.NaN,
                    Volume = (double?)response.ExchangeVolume ?? double.NaN
                };
                PushMessage(dayBar);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Builds a five-level book by asking for ask and bid price and size at each level as
        /// separate data points, four requests per level and twenty in all. All levels share one
        /// timestamp, and a missing value at any level throws, so no book is pushed for that poll.
        /// </summary>
        private void SendIntrinioRealtimeSecurityOption(string symbol)
        {
            try
            {
                var time = Core.Instance.TimeUtils.DateTimeUtcNow;
                var quotes = new DOMQuote(symbol, time);

                decimal? price = _securityApi.GetSecurityDataPointNumber(symbol, "ask_price@1");
                decimal? size = _securityApi.GetSecurityDataPointNumber(symbol, "ask_size@1");

                quotes.Asks.Add(new Level2Quote(QuotePriceType.Ask, symbol, "1", (double)price!, (double)size!, time));

                decimal? price2 = _securityApi.GetSecurityDataPointNumber(symbol, "bid_price@1");
                decimal? size2 = _securityApi.GetSecurityDataPointNumber(symbol, "bid_size@1");

                quotes.Bids.Add(new Level2Quote(QuotePriceType.Bid, symbol, "1", (double)price2!, (double)size2!, time));

                // Levels 2 through 5 repeat the level-1 pattern with the level number in the tag
                // and as the quote id.
                for (int i = 2; i <= 5; i++)
                {
                    price = _securityApi.GetSecurityDataPointNumber(symbol, $"ask_price@{i}");
                    size = _securityApi.GetSecurityDataPointNumber(symbol, $"ask_size@{i}");
                    quotes.Asks.Add(new Level2Quote(QuotePriceType.Ask, symbol, i.ToString(), (double)price!, (double)size!, time));

                    price = _securityApi.GetSecurityDataPointNumber(symbol, $"bid_price@{i}");
                    size = _securityApi.GetSecurityDataPointNumber(symbol, $"bid_size@{i}");
                    quotes.Bids.Add(new Level2Quote(QuotePriceType.Bid, symbol, i.ToString(), (double)price!, (double)size!, time));
                }

                PushMessage(quotes);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }
    }
}
