/*
 * Adapts a Bybit market client to the platform's Vendor contract. Connect fills SymbolManager with
 * every enabled category, links option symbols to an underlier index symbol, then opens the client
 * connection and the external history vendor. OnConnected attaches the client's realtime events,
 * and the callbacks turn trades, quotes, order books, tickers and prices into platform messages
 * through PushMessage. Subscribe and UnSubscribe route each request by quote type and symbol kind;
 * for Last they also create or drop a per-symbol trade buffer, which LoadHistoryFromVendor merges
 * with REST trade history. Disconnect detaches the same handlers and clears all per-session state.
 */
#nullable enable annotations

#region imports

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using BybitV5API.API;
using BybitV5API.API.Models;
using BybitV5API.Market;
using BybitV5API.Utils;
using BybitV5Vendor;
using BybitV5Vendor.Internal;
using HistoryGateway.Client.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage.InMemory;
using TradingPlatform.DataLayer.ExternalMarketDataVendor;

#endregion


internal class BybitV5VendorServiceImpl : Vendor
{
    /// <summary>
    /// Source of the symbol lists, REST candles, trades and open interest, the realtime event
    /// stream and the connection settings.
    /// </summary>
    private readonly BybitMarketClient _client;
    /// <summary>
    /// Serves candle feeds whose feed name starts with the Bybit feed name, and handles tick,
    /// statistics and volume-analysis requests; tick history calls back into LoadHistoryFromVendor.
    /// </summary>
    private readonly ExternalMarketDataVendor _externalMarketDataVendor;
    /// <summary>
    /// Holds every symbol loaded during Connect and resolves terminal symbol ids for all the
    /// request methods; it is disposed on Disconnect.
    /// </summary>
    protected readonly BybitSymbolStorage SymbolManager;
    private readonly string _vendorName;
    protected readonly ActionRepeater ActionRepeater;
    /// <summary>
    /// Last tick timestamp issued per terminal symbol id by OnMarketTrade, kept so that realtime
    /// trade times for one symbol never repeat or go backwards.
    /// </summary>
    private Dictionary<string, long> _tradeLastTicks;
    /// <summary>
    /// Recent realtime trades per terminal symbol id, each kept in a storage built with a
    /// one-minute span; an entry exists only between a Last subscription and its unsubscription.
    /// </summary>
    private ConcurrentDictionary<string, QuotesInMemoryStorage<Last>> _tradesBuffer;

    public IBybitClientSettings ClientSettings => _client.Settings;
    public string ConnectionName => _vendorName;

    public BybitV5VendorServiceImpl(BybitMarketClient client, ExternalMarketDataVendor externalMarketDataVendor, string vendorName)
    {
        _client = client;
        _externalMarketDataVendor = externalMarketDataVendor;
        _vendorName = vendorName;
        SymbolManager = new BybitSymbolStorage();
        ActionRepeater = new ActionRepeater();
        _tradeLastTicks = new();
        _tradesBuffer = new();
    }

    /// <summary>
    /// Loads spot, linear, inverse and option symbols in that order, and options must stay last
    /// because their underlier fallback searches the linear perpetuals already stored. The first
    /// cancellation or error message returns at once, and symbols added before that point stay in
    /// SymbolManager.
    /// </summary>
    public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
    {
        CancellationToken cancellationToken = connectRequestParameters.CancellationToken;
        string message;

        // Each category tests cancellation before the error message, so a cancelled request
        // reports Cancelled even if the client also returned a message.
        if (ClientSettings.UseSpot)
        {
            var spotSymbols = _client.GetSpotSymbols(cancellationToken, out message);
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.OperationCancelled);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            foreach (var symbol in spotSymbols)
                SymbolManager.Add(symbol);
        }

        if (ClientSettings.UseLinear)
        {
            var linearSymbols = _client.GetLinearSymbols(cancellationToken, out message);
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.OperationCancelled);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);
            foreach (var symbol in linearSymbols)
            {
                SymbolManager.Add(symbol);
                // A linear contract with a spot index also yields a separate index symbol, which
                // SubscribeSymbol later routes to the index-price stream.
                if (symbol.HasSpotIndexSymbol)
                    SymbolManager.Add(new BybitIndexSymbol(symbol));
            }
        }

        if (ClientSettings.UseInverse)
        {
            var inverseSymbols = _client.GetInverseSymbols(cancellationToken, out message);
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.OperationCancelled);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);
            foreach (var symbol in inverseSymbols)
            {
                SymbolManager.Add(symbol);
                if (symbol.HasSpotIndexSymbol)
                    SymbolManager.Add(new BybitIndexSymbol(symbol));
            }
        }

        // Strikes are fetched once per entry of BaseCoins; any single failure aborts the whole
        // connect.
        if (ClientSettings.UseOptions)
        {
            string error = null!;
            foreach (var baseCoin in BybitV5API.API.REST.BybitConstants.BaseCoins)
            {
                var optionSymbols = _client.GetStrikes(baseCoin, cancellationToken, out error);
                if (cancellationToken.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(Strings.OperationCancelled);
                if (!string.IsNullOrEmpty(error))
                    return ConnectionResult.CreateFail(error);

                foreach (BybitOptionSymbol optionSymbol in optionSymbols)
                {
                    // The underlier comes first from the index symbols by Bybit id; failing that,
                    // a linear perpetual with the same base and quote coin is wrapped as an option
                    // underlier symbol, given the option's underlier id and registered.
                    if (!SymbolManager.IndexSymbols.TryGetByBybitId(optionSymbol.UnderlierBybitId, out var underlierSymbol))
                    {
                        if (SymbolManager.FutureSymbols.FirstOrDefault(futureSymbol => futureSymbol.ContractType == BybitContractType.LinearPerpetual
                            && futureSymbol.BaseCoin == optionSymbol.BaseCoin
                            && futureSymbol.QuoteCoin == optionSymbol.QuoteCoin) is { } perpetualSymbol)
                        {
                            var optionUnderlierIndexSymbol = new BybitOptionUnderlierIndexSymbol(perpetualSymbol)
                            {
                                Symbol = optionSymbol.UnderlierBybitId
                            };
                            underlierSymbol = optionUnderlierIndexSymbol;
                            SymbolManager.Add(optionUnderlierIndexSymbol);
                        }
                    }

                    // An option whose underlier cannot be resolved either way is dropped and never
                    // reaches SymbolManager.
                    if (underlierSymbol is not null)
                    {
                        optionSymbol.Underlier = underlierSymbol;
                        SymbolManager.Add(optionSymbol);
                    }
                }
            }
        }

        // The client connection opens only after all symbol lists are loaded; on failure
        // cancellation is checked first so a cancelled connect is not reported as a failure.
        if (!_client.Connect(cancellationToken, ConnectionName, out message))
        {
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Strings.OperationCancelled);
            return ConnectionResult.CreateFail(message);
        }
        // The external vendor gets only symbols whose feed name starts with the Bybit feed name
        // and supplies candles for them.
        var vendorConnectionResult = _externalMarketDataVendor.Connect(connectRequestParameters, static symbol =>
            symbol.FeedName.StartsWith(Strings.BybitFeedName), QClientProvidedData.Candles);
        // A failed external-vendor connection does not fail Connect; it only pushes a refuse deal
        // ticket with that vendor's message.
        if (vendorConnectionResult.State != ConnectionState.Connected)
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(vendorConnectionResult.Message));

        return ConnectionResult.CreateSuccess(Strings.OperationCancelled);
    }

    /// <summary>
    /// Attaches the same nine handlers that Disconnect removes; both lists must stay in step, or a
    /// reconnect would attach a handler twice and push duplicate messages.
    /// </summary>
    public override void OnConnected(CancellationToken token)
    {
        if (_client is not null)
        {
            _client.OnMarketTrade += OnMarketTrade;
            _client.OnMarketQuote += OnMarketBBO;
            _client.OnOrderBookSnapshot += OnOrderBookSnapshot;
            _client.OnOrderBookUpdate += OnOrderBookUpdate;
            _client.OnTicker += OnTicker;
            _client.OnMarkPrice += OnMarkPrice;
            _client.OnIndexPrice += OnIndexPrice;
            _client.OnUnderlyingPrice += OnUnderlyingPrice;
            _client.OnLog += OnLog;
        }

        base.OnConnected(token);
    }

    /// <summary>
    /// Success only while the client reports a connection; round-trip time and ping time are taken
    /// from the client.
    /// </summary>
    public override PingResult Ping()
    {
        return new PingResult
        {
            State = _client.IsConnected ? PingEnum.Success : PingEnum.OutOfService,
            RoundTripTime = _client.RoundTripTime,
            PingTime = _client.Ping
        };
    }

    /// <summary>
    /// Detaches the handlers before disconnecting the client, then clears the trade timestamps and
    /// buffers so a later session starts from empty state, and finally shuts down the repeater, the
    /// external vendor and the symbol storage.
    /// </summary>
    public override void Disconnect()
    {
        if (_client is not null)
        {
            _client.OnMarketTrade -= OnMarketTrade;
            _client.OnMarketQuote -= OnMarketBBO;
            _client.OnOrderBookSnapshot -= OnOrderBookSnapshot;
            _client.OnOrderBookUpdate -= OnOrderBookUpdate;
            _client.OnTicker -= OnTicker;
            _client.OnMarkPrice -= OnMarkPrice;
            _client.OnIndexPrice -= OnIndexPrice;
            _client.OnUnderlyingPrice -= OnUnderlyingPrice;
            _client.OnLog -= OnLog;
            _client.Disconnect();
        }
        _tradeLastTicks.Clear();
        _tradesBuffer.Clear();
        ActionRepeater?.Dispose();
        _externalMarketDataVendor?.Disconnect();
        SymbolManager.Dispose();
        base.Disconnect();
    }

    /// <summary>
    /// Declares that no system symbol is required and that symbol licensing applies.
    /// </summary>
    public override IList<MessageRule> GetRules(CancellationToken token)
    {
        return new List<MessageRule>
        {
            new()
            {
                Name = Strings.RequiredSystemSymbol,
                Value = false,
            },
            new LicenceMessageRule()
            {
                Name = Strings.SymbolLicence,
                Value = true
            },
        };
    }

    /// <summary>
    /// Spot maps to Stock, linear to Future and Crypto, inverse to Future and Index, options to
    /// Option; the HashSet keeps Future once when linear and inverse are both enabled.
    /// </summary>
    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        var symbolTypes = new HashSet<SymbolType>();
        if (ClientSettings.UseSpot)
        {
            symbolTypes.Add(SymbolType.Stock);
        }
        if (ClientSettings.UseLinear)
        {
            symbolTypes.Add(SymbolType.Future);
            symbolTypes.Add(SymbolType.Crypto);
        }
        if (ClientSettings.UseInverse)
        {
            symbolTypes.Add(SymbolType.Future);
            symbolTypes.Add(SymbolType.Index);
        }
        if (ClientSettings.UseOptions)
        {
            symbolTypes.Add(SymbolType.Option);
        }
        return new()
        {
            SymbolTypes = symbolTypes.ToList()
        };
    }

    /// <summary>
    /// Options are left out here and are served through GetStrikes and GetOptionSeries; symbols
    /// that fail conversion are skipped.
    /// </summary>
    public override IList<MessageSymbol> GetSymbols(CancellationToken token)
    {
        List<MessageSymbol> symbols = [];
        foreach (var symbol in SymbolManager)
        {
            if (symbol.Type == BybitSymbolType.Option)
                continue;

            if (TryConvertSymbolToMessageSymbol(symbol, out var messageSymbol))
                symbols.Add(messageSymbol);
        }
        return symbols;
    }

    /// <summary>
    /// Collects one asset per distinct coin across base and quote coins, with the first occurrence
    /// kept; for example BTCUSDT and ETHUSDT yield BTC, USDT and ETH.
    /// </summary>
    public override IList<MessageAsset> GetAssets(CancellationToken token)
    {
        Dictionary<string, MessageAsset> assetDictionary = new();
        foreach (var symbol in SymbolManager)
        {
            if (!assetDictionary.ContainsKey(symbol.BaseCoin))
            {
                if (TryConvertCoinToMessageAsset(symbol.BaseCoin, out var baseCoin))
                    assetDictionary.Add(symbol.BaseCoin, baseCoin);
            }
            if (!assetDictionary.ContainsKey(symbol.QuoteCoin))
            {
                if (TryConvertCoinToMessageAsset(symbol.QuoteCoin, out var quoteCoin))
                    assetDictionary.Add(symbol.QuoteCoin, quoteCoin);
            }
        }

        return assetDictionary.Values.ToList();
    }

    /// <summary>
    /// One exchange whose id equals the ExchangeId set on every converted symbol.
    /// </summary>
    public override IList<MessageExchange> GetExchanges(CancellationToken token)
    {
        return
        [
            new MessageExchange()
            {
                Id = Strings.BybitName,
                ExchangeName = Strings.BybitName
            },
        ];
    }

    /// <summary>
    /// Root matches the BaseCoin that conversion writes into Root for perpetuals; symbols that fail
    /// conversion are skipped.
    /// </summary>
    public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
    {
        List<MessageSymbolInfo> symbolInfos = [];
        foreach (var symbol in SymbolManager.GetFutures(requestParameters.Root))
        {
            if (TryConvertSymbolToMessageSymbol(symbol, out var messageSymbol))
                symbolInfos.Add(messageSymbol);
        }

        return symbolInfos;
    }

    /// <summary>
    /// Name and type filtering is left to the symbol storage; only conversion failures are dropped
    /// here.
    /// </summary>
    public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
    {
        List<MessageSymbolInfo> symbolInfos = [];
        foreach (var symbol in SymbolManager.FindSymbols(requestParameters.FilterName, requestParameters.SymbolTypes))
        {
            if (TryConvertSymbolToMessageSymbol(symbol, out var messageSymbol))
                symbolInfos.Add(messageSymbol);
        }
        return symbolInfos;
    }

    /// <summary>
    /// Linear scan over all option symbols; the expiration must equal the delivery DateTime exactly
    /// and the underlier is matched by terminal id.
    /// </summary>
    public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
    {
        List<MessageSymbolInfo> messageSymbolInfos = [];
        foreach (var symbol in SymbolManager.OptionSymbols)
        {
            if (symbol.DeliveryDateTime == requestParameters.ExpirationDate && symbol.Underlier.TerminalSymbolId == requestParameters.UnderlierId)
            {
                if (TryConvertSymbolToMessageSymbol(symbol, out var messageSymbol))
                    messageSymbolInfos.Add(messageSymbol);
            }
        }
        return messageSymbolInfos;
    }

    /// <summary>
    /// Builds one series per distinct delivery time for the underlier. The series Id is the
    /// underlier id, a space and the delivery DateTime's default string, the same form conversion
    /// writes to OptionSerieId, so both must change together or strikes lose their series.
    /// </summary>
    public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
    {
        var optionSeries = new Dictionary<DateTime, MessageOptionSerie>();
        foreach (var symbol in SymbolManager.OptionSymbols)
        {
            if (symbol.Underlier.TerminalSymbolId == requestParameters.UnderlierId && !optionSeries.ContainsKey(symbol.DeliveryDateTime))
            {
                optionSeries.Add(symbol.DeliveryDateTime, new MessageOptionSerie()
                {
                    ExchangeId = requestParameters.ExchangeId,
                    ExpirationDate = symbol.DeliveryDateTime,
                    UnderlierId = requestParameters.UnderlierId,
                    Id = new StringBuilder(requestParameters.UnderlierId).Append(' ').Append(symbol.DeliveryDateTime).ToString(),
                });
            }
        }
        return optionSeries.Values.ToList();
    }

    /// <summary>
    /// Falls back to the base implementation when the id is unknown or the symbol has no price
    /// step.
    /// </summary>
    public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
    {
        if (SymbolManager.TryGetSymbol(requestParameters.SymbolId, out var symbol) && TryConvertSymbolToMessageSymbol(symbol, out var messageSymbol))
            return messageSymbol;
        else
            return base.GetNonFixedSymbol(requestParameters);
    }

    /// <summary>
    /// Данного vendor не реализует GetSymbol и требуется явно указать что мы действительно хотим получать NonFixedSymbol
    /// </summary>
    public override bool AllowNonFixedList => ClientSettings.UseOptions;

    /// <summary>
    /// Unknown ids are ignored. Quote, Level2 and Mark subscribe only when the symbol advertises
    /// that stream; Last picks a stream by symbol kind.
    /// </summary>
    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!SymbolManager.TryGetSymbol(parameters.SymbolId, out var symbol))
            return;

        switch (parameters.SubscribeType)
        {
            case SubscribeQuoteType.Quote:
                if (symbol.IsSupportedRealtimeQuotes)
                    _client.SubscribeQuote(symbol, parameters.CancellationToken);
                break;
            case SubscribeQuoteType.Level2:
                if (symbol.IsSupportedRealtimeOrderBook)
                    _client.SubscribeLevel2(symbol, parameters.CancellationToken);
                break;
            case SubscribeQuoteType.Last:
                // The option-underlier case is tested before the plain index case, so such a
                // symbol subscribes through one of its options' underlier price rather than the
                // index-price stream; with no matching option nothing is subscribed.
                if (symbol is BybitOptionUnderlierIndexSymbol optionUnderlierPrice)
                {
                    if (SymbolManager.TryGetOptionSymbol(optionUnderlierPrice, out var optionSymbol))
                        _client.SubscribeOptionUnderlierPrice(optionSymbol, parameters.CancellationToken);
                }
                else if (symbol is BybitIndexSymbol indexSymbol)
                    _client.SubscribeIndexPrice(indexSymbol, parameters.CancellationToken);
                else
                    _client.SubscribeLast(symbol, parameters.CancellationToken);

                // Every Last subscription gets a trade buffer, and a repeat subscription keeps the
                // existing one; only OnMarketTrade writes into it.
                if (!_tradesBuffer.ContainsKey(symbol.TerminalSymbolId))
                    _tradesBuffer.TryAdd(symbol.TerminalSymbolId, new QuotesInMemoryStorage<Last>(TimeSpan.FromMinutes(1)));
                break;
            case SubscribeQuoteType.Mark:
                if (symbol.IsSupportedRealtimeMarkPrice)
                    _client.SubscribeMark(symbol, parameters.CancellationToken);
                break;
        }
    }

    /// <summary>
    /// Mirrors SubscribeSymbol, with the same stream choice per quote type and symbol kind.
    /// </summary>
    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        if (!SymbolManager.TryGetSymbol(parameters.SymbolId, out var symbol))
            return;

        switch (parameters.SubscribeType)
        {
            case SubscribeQuoteType.Quote:
                if (symbol.IsSupportedRealtimeQuotes)
                    _client.UnsubscribeQuote(symbol, parameters.CancellationToken);
                break;
            case SubscribeQuoteType.Level2:
                if (symbol.IsSupportedRealtimeOrderBook)
                    _client.UnsubscribeLevel2(symbol, parameters.CancellationToken);
                break;
            case SubscribeQuoteType.Last:
                if (symbol is BybitOptionUnderlierIndexSymbol optionUnderlierPrice)
                {
                    if (SymbolManager.TryGetOptionSymbol(optionUnderlierPrice, out var optionSymbol))
                        _client.UnsubscribeOptionUnderlierPrice(optionSymbol, parameters.CancellationToken);
                }
                else if (symbol is BybitIndexSymbol indexSymbol)
                    _client.UnsubscribeIndexPrice(indexSymbol, parameters.CancellationToken);
                else
                    _client.UnsubscribeLast(symbol, parameters.CancellationToken);

                // Any Last unsubscription drops the symbol's buffer and the trades it held, so
                // LoadHistoryFromVendor then relies on REST history alone.
                _tradesBuffer.TryRemove(symbol.TerminalSymbolId, out _);
                break;
            case SubscribeQuoteType.Mark:
                if (symbol.IsSupportedRealtimeMarkPrice)
                    _client.UnsubscribeMark(symbol, parameters.CancellationToken);
                break;
        }
    }

    #region SubscribeLog

    /// <summary>
    /// Trade and Bid_Ask are always offered; MidPoint and Ticks only when the external vendor
    /// allows them. Time periods come from the keys of SupportedPeriods, and the tick download step
    /// is one day when the external vendor allows Trade, otherwise one hour.
    /// </summary>
    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
        var settings = _externalMarketDataVendor.GetHistoryMetadata(cancelationToken);
        List<string> aggregations = [Strings.Trade, Strings.Bid_Ask];
        if (settings.AllowedAggregations.Contains(Strings.MidPoint))
            aggregations.Add(Strings.MidPoint);
        if (settings.AllowedAggregations.Contains(Strings.Ticks))
            aggregations.Add(Strings.Ticks);
        return new()
        {
            AllowedAggregations = aggregations.ToArray(),
            AllowedPeriodsHistoryAggregationTime = BybitV5Definitions.SupportedPeriods
                .Select(static p => p.Key)
                .ToArray(),
            AllowedHistoryTypesHistoryAggregationTime = [HistoryType.Last, HistoryType.Mark],
            AllowedHistoryTypesHistoryAggregationTick = [HistoryType.Last],
            AllowedPeriodsHistoryAggregationTimeStatistics = settings.AllowedPeriodsHistoryAggregationTimeStatistics,
            AllowedBasePeriodsHistoryAggregationTimeStatistics = settings.AllowedBasePeriodsHistoryAggregationTimeStatistics,
            DownloadingStep_Minute = TimeSpan.FromMinutes(999),
            DownloadingStep_Day = TimeSpan.FromDays(999),
            DownloadingStep_Tick = settings.AllowedAggregations.Contains(Strings.Trade) ? TimeSpan.FromDays(1) : TimeSpan.FromHours(1)
        };
    }

    /// <summary>
    /// Tick requests go to the external vendor with LoadHistoryFromVendor as its loader, time
    /// requests are built here from client candles, and statistics and volume-profile requests go
    /// to the external vendor with no loader. An unknown symbol or any other aggregation yields an
    /// empty list.
    /// </summary>
    public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
    {
        if (!SymbolManager.TryGetSymbol(requestParameters.SymbolId, out var symbol))
            return new List<IHistoryItem>();

        switch (requestParameters.Aggregation)
        {
            case HistoryAggregationTick aggregationTick:

                // Only Last ticks are provided; other tick history types return empty.
                if (aggregationTick.HistoryType != HistoryType.Last)
                    return new List<IHistoryItem>();

                return _externalMarketDataVendor.LoadHistory(requestParameters, LoadHistoryFromVendor);

            case HistoryAggregationTime aggregationTime:

                // Options get no candles, and Stock symbols, which is what spot maps to, get no
                // Mark candles.
                if (requestParameters.Symbol.SymbolType == SymbolType.Option)
                    return new List<IHistoryItem>();

                if (requestParameters.Symbol.SymbolType == SymbolType.Stock && aggregationTime.HistoryType == HistoryType.Mark)
                    return new List<IHistoryItem>();

                // The platform period is converted to the Bybit candle period before either candle
                // request.
                var period = aggregationTime.Period.ToBybitCandlePeriod();
                string error;
                BybitCandle[] candles;

                switch (aggregationTime.HistoryType)
                {
                    case HistoryType.Last:
                        candles = _client.GetLastHistoryCandles(symbol, requestParameters.FromTime, requestParameters.ToTime,
                            period, requestParameters.CancellationToken, out error);
                        break;
                    case HistoryType.Mark:
                        candles = _client.GetMarkPriceCandles(symbol, requestParameters.FromTime, requestParameters.ToTime,
                            period, requestParameters.CancellationToken, out error);
                        break;
                    default:
                        candles = [];
                        error = $"{Strings.HistoryType}{aggregationTime.HistoryType}{Strings.NotSupported}{requestParameters.SymbolId}{Strings.Symbol}";
                        break;
                }

                // Covers both a client failure and the unsupported history type set above: a
                // ticket is pushed and the caller gets no bars.
                if (!string.IsNullOrEmpty(error))
                {
                    PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    return new List<IHistoryItem>();
                }

                // Open interest is fetched only when the setting is on, the symbol's category
                // supports it and the period maps to an open-interest period; a failure here only
                // pushes a ticket and the candles are still returned.
                var openInterestDict = new Dictionary<DateTime, BybitOpenInterest>();
                if (_client.Settings.LoadOpenInterest
                    && BybitV5Definitions.SupportedCategoriesWithOpenInterest.Contains(symbol.Category)
                    && aggregationTime.Period.TryGetBybitOpenInterestPeriod(out var oiPeriod))
                {
                    var openInterestItems = _client.GetOpenInterest(symbol, requestParameters.FromTime, requestParameters.ToTime,
                        oiPeriod, requestParameters.CancellationToken, out error);
                    if (!string.IsNullOrEmpty(error))
                    {
                        PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
                    }
                    else
                    {
                        foreach (BybitOpenInterest item in openInterestItems)
                        {
                            // Entries missing a value or a timestamp are skipped, which is what
                            // lets the value be read with the null-forgiving operator when bars
                            // are built.
                            if (item.OpenInterest is null || item.Timestamp is null)
                                continue;
                            openInterestDict[item.Time] = item;
                        }
                    }
                }

                List<IHistoryItem> historyItems = new();
                foreach (var candle in candles)
                {
                    var historyItemBar = new HistoryItemBar
                    {
                        Close = candle.Close,
                        High = candle.High,
                        Low = candle.Low,
                        Open = candle.Open,
                        Volume = candle.Volume ?? default,
                        QuoteAssetVolume = candle.Turnover ?? default,
                        TicksLeft = candle.Time.Ticks
                    };
                    // Open interest attaches only on an exact time match with the candle; other
                    // bars keep the default value.
                    if (openInterestDict.TryGetValue(candle.Time, out var item))
                        historyItemBar.OpenInterest = item.OpenInterest!.Value;
                    historyItems.Add(historyItemBar);
                }
                // Bars are sorted ascending by start ticks, so the client's candle order does not
                // matter.
                if (historyItems.Count > 0)
                    historyItems.Sort(static (a, b) => a.TicksLeft.CompareTo(b.TicksLeft));
                openInterestDict.Clear();
                return historyItems;

            case HistoryAggregationTimeStatistics:
            case HistoryAggregationVolumeProfile:

                return _externalMarketDataVendor.LoadHistory(requestParameters, null);
        }

        return new List<IHistoryItem>();
    }

    /// <summary>
    /// Merges REST trade history with the realtime buffer into tick items whose times only
    /// increase. When the buffer's TryGet reports the Default interval, the buffered trades are
    /// returned alone; when it reports another interval, that interval replaces the request's; when
    /// there is no buffer or TryGet fails, only REST trades are used.
    /// </summary>
    IList<IHistoryItem> LoadHistoryFromVendor(HistoryRequestParameters requestParameters)
    {
        var historyItems = new List<IHistoryItem>();

        Last[] readOnlyCollection = null!;
        Interval<DateTime> intervalStored = default;
        if (!_tradesBuffer.TryGetValue(requestParameters.SymbolId, out var quotesStorage) || !quotesStorage.TryGet(requestParameters.Interval,
                ref readOnlyCollection, ref intervalStored))
        {
            readOnlyCollection = [];
        }
        else
        {
            if (intervalStored == Interval<DateTime>.Default)
                return readOnlyCollection.Select(static last => new HistoryItemLast(last)).ToList<IHistoryItem>();

            requestParameters.Interval = intervalStored;
        }

        // An unknown symbol returns an empty list, even if buffered trades were found.
        if (!SymbolManager.TryGetSymbol(requestParameters.SymbolId, out var symbol))
            return historyItems;

        // A REST error pushes a ticket but processing continues with the returned array.
        var tradesHistory = _client.GetTradesHistory(symbol, requestParameters.CancellationToken, out string error);
        if (!string.IsNullOrEmpty(error))
            PushMessage(MessageDealTicket.CreateRefuseDealTicket(error));
        long lastTicks = 0L;
        BybitMarketTrade? lastTrade = null;
        long lastId = 0L;

        // The array is walked from its last element to its first. Trades outside FromTime..ToTime
        // are skipped, and a time not after the previous one is bumped by one tick; three trades
        // at tick 1000 become 1000, 1001 and 1002.
        for (int i = tradesHistory.Length - 1; i >= 0; i--)
        {
            var trade = tradesHistory[i];
            if (requestParameters.FromTime.Ticks > trade.Time.Ticks || requestParameters.ToTime.Ticks < trade.Time.Ticks)
                continue;
            if (lastTicks >= trade.Time.Ticks)
                ++lastTicks;
            else
                lastTicks = trade.Time.Ticks;
            historyItems.Add(new HistoryItemLast
            {
                Price = trade.Price,
                Volume = trade.Size,
                AggressorFlag = trade.Side.ToAggressorFlag(),
                TicksLeft = lastTicks
            });

            lastTrade = trade;
        }

        // The id of the last trade emitted, when numeric, marks where REST history ends and
        // buffered trades begin.
        if (lastTrade is not null && long.TryParse(lastTrade.TradeId, out long lastTradeId))
            lastId = lastTradeId;

        var lastHistoryItem = historyItems.LastOrDefault();
        // Buffered trades with numeric ids up to lastId repeat REST trades and are skipped. The
        // first newer trade zeroes lastId, so every later one is kept unchecked; with lastId 500
        // and buffer ids 499, 500, 501 and 502, only 501 and 502 are appended.
        foreach (var trade in readOnlyCollection)
        {
            if (lastId != 0L && long.TryParse(trade.TradeId, out long tradeId) && tradeId <= lastId)
                continue;

            lastId = 0L;
            var historyItem = new HistoryItemLast(trade);
            // Keeps times increasing across the boundary between REST items and buffered items.
            if (lastHistoryItem is not null && lastHistoryItem.TicksLeft >= historyItem.TicksLeft)
                historyItem.TicksLeft = lastHistoryItem.TicksLeft + 1L;
            lastHistoryItem = historyItem;
            historyItems.Add(historyItem);
        }

        return historyItems;
    }

    /// <summary>
    /// Volume-analysis metadata comes entirely from the external vendor.
    /// </summary>
    public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
    {
        return _externalMarketDataVendor.GetVolumeAnalysisMetadata();
    }

    /// <summary>
    /// Volume analysis is delegated unchanged to the external vendor.
    /// </summary>
    public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
    {
        return _externalMarketDataVendor.LoadVolumeAnalysis(requestParameters);
    }

    #endregion

    #region Market Callbacks

    /// <summary>
    /// Makes each symbol's trade times strictly increasing: with a stored 1000, a trade at 1000
    /// becomes 1001 and a following trade at 990 becomes 1002. The time is rebuilt as UTC, the
    /// trade is buffered only if the symbol has a Last buffer, and it is always pushed.
    /// </summary>
    private void OnMarketTrade(BybitSymbol symbol, BybitRealtimeMarketTrade trade)
    {
        long lastTicks = _tradeLastTicks.GetValueOrDefault(symbol.TerminalSymbolId, 0L);
        long ticks = trade.Time.Ticks;
        if (ticks <= lastTicks)
            ticks = lastTicks + 1L;
        _tradeLastTicks[symbol.TerminalSymbolId] = ticks;
        var last = new Last(symbol.TerminalSymbolId, trade.Price, trade.Size, new DateTime(ticks, DateTimeKind.Utc))
        {
            AggressorFlag = trade.Side.ToAggressorFlag(),
            TradeId = trade.TradeId
        };

        // Linear and spot trades get turnover as price times size, for example 50000 × 0.1 = 5000;
        // inverse trades get size divided by price, for example 100 / 50000 = 0.002; other symbols
        // leave QuoteAssetVolume unset.
        if (symbol.IsLinear || symbol.Type is BybitSymbolType.Spot)
            last.QuoteAssetVolume = trade.Price * trade.Size;
        else if (symbol.IsInverse)
            last.QuoteAssetVolume = trade.Size / trade.Price;

        if (_tradesBuffer.TryGetValue(last.SymbolId, out var quotesStorage))
            quotesStorage.Put(last);
        PushMessage(last);
    }

    /// <summary>
    /// Top-of-book bid and ask with their sizes become a single Quote carrying the event time.
    /// </summary>
    private void OnMarketBBO(BybitSymbol symbol, BybitRealtimeMarketQuote quote)
    {
        PushMessage(new Quote(symbol.TerminalSymbolId, quote.BidPrice, quote.BidSize, quote.AskPrice, quote.AskSize, quote.Time));
    }

    /// <summary>
    /// Each changed level is pushed as its own Level2Quote, with asks and bids interleaved by index
    /// until both arrays are exhausted; a level with size zero arrives marked Closed.
    /// </summary>
    private void OnOrderBookUpdate(BybitSymbol symbol, BybitMarketOrderBook orderBook)
    {
        int max = Math.Max(orderBook.Asks.Length, orderBook.Bids.Length);
        for (int i = 0; i < max; i++)
        {
            if (orderBook.Asks.Length > i)
                PushMessage(ConvertQuote(symbol, orderBook.Asks[i], QuotePriceType.Ask, orderBook.Time));
            if (orderBook.Bids.Length > i)
                PushMessage(ConvertQuote(symbol, orderBook.Bids[i], QuotePriceType.Bid, orderBook.Time));
        }
    }

    /// <summary>
    /// A snapshot is gathered into one DOMQuote and pushed once, so the receiver can replace the
    /// whole book in a single step.
    /// </summary>
    private void OnOrderBookSnapshot(BybitSymbol symbol, BybitMarketOrderBook orderBook)
    {
        DOMQuote dom = new(symbol.TerminalSymbolId, orderBook.Time) { };
        int max = Math.Max(orderBook.Asks.Length, orderBook.Bids.Length);
        for (int i = 0; i < max; i++)
        {
            if (orderBook.Asks.Length > i)
                dom.Asks.Add(ConvertQuote(symbol, orderBook.Asks[i], QuotePriceType.Ask, orderBook.Time));
            if (orderBook.Bids.Length > i)
                dom.Bids.Add(ConvertQuote(symbol, orderBook.Bids[i], QuotePriceType.Bid, orderBook.Time));
        }
        PushMessage(dom);
    }

    /// <summary>
    /// The index price is sent as a Last with NaN size; the price value is read as present.
    /// </summary>
    private void OnIndexPrice(BybitIndexSymbol symbol, IBybitIndexPrice indexPrice)
    {
        PushMessage(new Last(symbol.TerminalSymbolId, indexPrice.IndexPrice!.Value, double.NaN, indexPrice.Time));
    }

    /// <summary>
    /// The mark price is sent with NaN as the last argument; the price value is read as present.
    /// </summary>
    private void OnMarkPrice(BybitSymbol symbol, IBybitMarkPrice markPrice)
    {
        PushMessage(new Mark(symbol.TerminalSymbolId, markPrice.Time, markPrice.MarkPrice!.Value, double.NaN));
    }

    /// <summary>
    /// The option underlier price is sent as a Last with NaN size under the symbol the handler
    /// receives.
    /// </summary>
    private void OnUnderlyingPrice(BybitSymbol symbol, IBybitOptionUnderlierPrice optionUnderlyingPrice)
    {
        PushMessage(new Last(symbol.TerminalSymbolId, optionUnderlyingPrice.UnderlyingPrice!.Value, double.NaN, optionUnderlyingPrice.Time));
    }

    /// <summary>
    /// Bid, ask, mark and last are copied only from snapshots; the remaining fields are copied from
    /// any message that carries them, so a delta updates just those fields.
    /// </summary>
    private void OnTicker(BybitSymbol symbol, BybitRealtimeTicker ticker, bool isSnapshot)
    {
        DayBar dayBar = new DayBar(symbol.TerminalSymbolId, ticker.Time);

        if (isSnapshot)
        {
            if (ticker.AskPrice.HasValue)
                dayBar.Ask = ticker.AskPrice.Value;
            if (ticker.AskSize.HasValue)
                dayBar.AskSize = ticker.AskSize.Value;
            if (ticker.BidPrice.HasValue)
                dayBar.Bid = ticker.BidPrice.Value;
            if (ticker.BidSize.HasValue)
                dayBar.BidSize = ticker.BidSize.Value;
            if (ticker.MarkPrice.HasValue)
                dayBar.Mark = ticker.MarkPrice.Value;
            if (ticker.LastPrice.HasValue)
                dayBar.Last = ticker.LastPrice.Value;
        }

        if (ticker.Volume24h.HasValue)
            dayBar.Volume = ticker.Volume24h.Value;
        if (ticker.FundingRate.HasValue)
            dayBar.FundingRate = ticker.FundingRate.Value;
        if (ticker.NextFundingTime.HasValue)
            dayBar.FundingTime = ticker.NextFundingTime.Value;
        if (ticker.HighPrice24h.HasValue)
            dayBar.High = ticker.HighPrice24h.Value;
        if (ticker.OpenInterest.HasValue)
            dayBar.OpenInterest = ticker.OpenInterest.Value;
        if (ticker.LowPrice24h.HasValue)
            dayBar.Low = ticker.LowPrice24h.Value;
        if (ticker.PrevPrice24h.HasValue)
            dayBar.PreviousClose = ticker.PrevPrice24h.Value;
        if (ticker.Delta.HasValue)
            dayBar.Delta = ticker.Delta.Value;
        if (ticker.Gamma.HasValue)
            dayBar.Gamma = ticker.Gamma.Value;
        if (ticker.Theta.HasValue)
            dayBar.Theta = ticker.Theta.Value;
        if (ticker.Vega.HasValue)
            dayBar.Vega = ticker.Vega.Value;

        // Price24hPercent is a fraction: last 100 and 0.05 give 5 percent and a change of 5.
        // Without it Change24h is used: a change of 2 at last 100 gives 2 percent. Both branches
        // need LastPrice.
        if (ticker.LastPrice.HasValue)
        {
            if (ticker.Price24hPercent.HasValue)
            {
                dayBar.ChangePercentage = ticker.Price24hPercent.Value * 100.0;
                dayBar.Change = ticker.LastPrice.Value * dayBar.ChangePercentage / 100.0;
            }
            else if (ticker.Change24h.HasValue)
            {
                dayBar.Change = ticker.Change24h.Value;
                dayBar.ChangePercentage = ticker.Change24h.Value * 100.0 / ticker.LastPrice.Value;
            }
        }

        // 24-hour turnover goes into QuoteAssetVolume, and the day bar is always pushed, even when
        // it carries only the time.
        if (ticker.Turnover24h.HasValue)
            dayBar.QuoteAssetVolume = ticker.Turnover24h.Value;
        PushMessage(dayBar);
    }

    /// <summary>
    /// Errors log at Error level and everything else at Info, tagged with the connection name.
    /// </summary>
    private void OnLog(string log, bool isError)
    {
        Core.Instance.Loggers.Log(log, isError ? LoggingLevel.Error : LoggingLevel.Info, ConnectionName);
    }

    #endregion

    #region Converting

    /// <summary>
    /// Convert to <see cref="MessageSymbol"/>
    /// </summary>
    /// <returns>Конвертация проведена успешно</returns>
    protected virtual bool TryConvertSymbolToMessageSymbol(BybitSymbol input, [NotNullWhen(true)]out MessageSymbol? output)
    {
        // The symbol is filled in steps: fixed defaults first, then expiry and lot limits, the
        // tick list, per-type fields and finally additional info.
        var messageSymbol = new MessageSymbol(input.TerminalSymbolId){
            VolumeType = SymbolVolumeType.Volume,
            Name = input.SymbolName,
            QuotingType = SymbolQuotingType.Quote,
            HistoryType = HistoryType.Last,
            SymbolType = input.Type.ToSymbolType(),
            Description = input.Description,
            DeltaCalculationType = DeltaCalculationType.Volume,
            LotSize = 1,
            AllowCalculateRealtimeChange = false,
            AllowCalculateRealtimeTicks = false,
            AllowCalculateRealtimeVolume = false,
            AllowCalculateRealtimeTrades = true,
            AllowAbbreviatePriceByTickSize = true,
            ExchangeId = Strings.BybitName,
            ProductAssetId = input.BaseCurrency,
            QuotingCurrencyAssetID = input.QuoteCurrency,
            AvailableOptions = input.HasOptions ? AvailableDerivatives.All : AvailableDerivatives.No,
            SymbolAdditionalInfo = new()
            {

            },
        };

        // Zero and missing delivery times both mean the symbol has no expiration.
        if (input.deliveryTime is not null && input.deliveryTime != 0)
        {
            messageSymbol.ExpirationDate = input.DeliveryDateTime;
        }

        if (input.LotSize is not null)
        {
            if (input.LotSize.Max is not null)
                messageSymbol.MaxLot = input.LotSize.Max.Value;
            if (input.LotSize.Min is not null)
                messageSymbol.MinLot = input.LotSize.Min.Value;
            if (input.LotSize.Step is not null)
                messageSymbol.LotStep = input.LotSize.Step.Value;
        }

        // Without a price step no tick list can be built; output is still set but false is
        // returned, and every caller in this class then skips the symbol.
        if (input.Price is null || input.Price.Step is null)
        {
            Core.Instance.Loggers.Log("Cant create variable tick list for symbol: " + input.TerminalSymbolId, "", LoggingLevel.Info);
            output = messageSymbol;
            return false;
        }

        // One tick band covers the whole price range, open-ended at infinity on any side the
        // exchange leaves unset.
        messageSymbol.VariableTickList = [
            new VariableTick(input.Price.Min ?? double.NegativeInfinity, input.Price.Max ?? double.PositiveInfinity, true, input.Price.Step.Value, 1)
        ];


        // Perpetuals use the base coin as Root, which is the key GetFutureContracts searches by.
        if (input.Type == BybitSymbolType.Perpetual)
        {
            messageSymbol.Root = input.BaseCoin;
            messageSymbol.FutureContractType = FutureContractType.Perpetual;
        }
        else if (input.Type == BybitSymbolType.Spot)
        {
            // Spot overrides the lot step with the base precision, and it reads LotSize and
            // BasePrecision as present.
            messageSymbol.LotStep = input.LotSize!.BasePrecision!.Value;
        }
        else if (input.Type == BybitSymbolType.Option)
        {
            if (input is BybitOptionSymbol optionSymbol)
            {
                messageSymbol.UnderlierId = optionSymbol.Underlier.TerminalSymbolId;
                // Same id form as the series Id built in GetOptionSeries, so each strike joins its
                // series.
                messageSymbol.OptionSerieId = new StringBuilder(messageSymbol.UnderlierId).Append(' ').Append(optionSymbol.DeliveryDateTime).ToString();
                if (optionSymbol.OptionsType is not null)
                    messageSymbol.OptionType = optionSymbol.OptionsType.Value.ToOptionType();
                if (optionSymbol.StrikePrice is not null)
                    messageSymbol.StrikePrice = optionSymbol.StrikePrice.Value;
            }
        }

        // Leverage and each present lot limit become additional-info items in one group with sort
        // index 100.
        if (input.Leverage is not null)
        {
            messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
            {
                GroupInfo = Strings.GroupInfo,
                SortIndex = 100,
                Id = Strings.MinLeverage,
                NameKey = loc.key(Strings.MinLeverage),
                ToolTipKey = loc._(Strings.MinLeverage, null, Strings.LocalizationGroup),
                DataType = ComparingType.Decimal,
                Value = input.Leverage.Min,
                Hidden = false,
            });
            messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
            {
                GroupInfo = Strings.GroupInfo,
                SortIndex = 100,
                Id = Strings.MaxLeverage,
                NameKey = loc.key(Strings.MaxLeverage),
                ToolTipKey = loc._(Strings.MaxLeverage, null, Strings.LocalizationGroup),
                DataType = ComparingType.Decimal,
                Value = input.Leverage.Max,
                Hidden = false,
            });
        }

        if (input.LotSize is not null)
        {
            if (input.LotSize.Min is not null)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = Strings.GroupInfo,
                    SortIndex = 100,
                    Id = Strings.MinOrderQty,
                    NameKey = loc.key(Strings.MinOrderQty),
                    ToolTipKey = loc._(Strings.MinOrderQty, null, Strings.LocalizationGroup),
                    DataType = ComparingType.Decimal,
                    Value = input.LotSize.Min.Value,
                    Hidden = false,
                });
            }
            if (input.LotSize.Max is not null)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = Strings.GroupInfo,
                    SortIndex = 100,
                    Id = Strings.MaxOrderQty,
                    NameKey = loc.key(Strings.MaxOrderQty),
                    ToolTipKey = loc._(Strings.MaxOrderQty, null, Strings.LocalizationGroup),
                    DataType = ComparingType.Decimal,
                    Value = input.LotSize.Max.Value,
                    Hidden = false,
                });
            }
            if (input.LotSize.MinAmount is not null)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = Strings.GroupInfo,
                    SortIndex = 100,
                    Id = Strings.MinOrderAmt,
                    NameKey = loc.key(Strings.MinOrderAmt),
                    ToolTipKey = loc._(Strings.MinOrderAmt, null, Strings.LocalizationGroup),
                    DataType = ComparingType.Decimal,
                    Value = input.LotSize.MinAmount.Value,
                    Hidden = false,
                });
            }
            if (input.LotSize.MaxAmount is not null)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = Strings.GroupInfo,
                    SortIndex = 100,
                    Id = Strings.MaxOrderAmt,
                    NameKey = loc.key(Strings.MaxOrderAmt),
                    ToolTipKey = loc._(Strings.MaxOrderAmt, null, Strings.LocalizationGroup),
                    DataType = ComparingType.Decimal,
                    Value = input.LotSize.MaxAmount.Value,
                    Hidden = false,
                });
            }
            if (input.LotSize.PostOnlyMax is not null)
            {
                messageSymbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem()
                {
                    GroupInfo = Strings.GroupInfo,
                    SortIndex = 100,
                    Id = Strings.PostOnlyMaxOrderQty,
                    NameKey = loc.key(Strings.PostOnlyMaxOrderQty),
                    ToolTipKey = loc._(Strings.PostOnlyMaxOrderQty, null, Strings.LocalizationGroup),
                    DataType = ComparingType.Decimal,
                    Value = input.LotSize.PostOnlyMax.Value,
                    Hidden = false,
                });
            }
        }

        // Copies the final lot step, including the spot override above.
        messageSymbol.NotionalValueStep = messageSymbol.LotStep;
        output = messageSymbol;
        return true;
    }

    /// <summary>
    /// The asset is always built from the coin name with a minimum change of 1e-8, so this returns
    /// true for every input.
    /// </summary>
    protected bool TryConvertCoinToMessageAsset(string input, [NotNullWhen(true)] out MessageAsset? output)
    {
        output = new MessageAsset()
        {
            Id = input,
            Name = input,
            Description = input,
            MinimumChange = 0.00000001,
        };
        return output is not null;
    }

    /// <summary>
    /// Reads a level array as price at index 0 and size at index 1. The id is the price text plus a
    /// side suffix, so an ask and a bid at one price stay distinct and later updates for that price
    /// and side reuse the id; size zero marks the level Closed.
    /// </summary>
    private static Level2Quote ConvertQuote(BybitSymbol symbol, double[] quoteValues, QuotePriceType pricetype, DateTime time)
    {
        double p = quoteValues[0];
        double s = quoteValues[1];
        string id = new StringBuilder().Append(p).Append(pricetype == QuotePriceType.Ask ? Strings.Ask : Strings.Bid).ToString();
        return new(pricetype, symbol.TerminalSymbolId, id, p, s, time)
        {
            Closed = s == 0.0,
        };
    }

    /// <summary>
    /// No balance calculator is supplied for any symbol or account.
    /// </summary>
    protected override IBalanceCalculator? CreateBalanceCalculator(Symbol symbol, Account account)
    {
        return null;
    }

    #endregion
}
