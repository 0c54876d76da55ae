/*
 * Connects the platform to Bitfinex market data. Connect loads asset labels, symbol details, the
 * derivative list, derivative statuses and tickers over REST into the shared Context, and stops at
 * the first error or cancellation. The symbol, asset and exchange requests then build platform
 * messages from that Context. After connection, public websocket events flow through
 * publicWS_NewData into day bars, quotes, order book and trade messages. LoadHistory pages
 * backwards through trades or candles and adds open interest for non-crypto symbols.
 * Context.LastTradeTimes is shared by quote and trade creation so that each pair's realtime
 * timestamps only move forward.
 */
using BitfinexVendor.Misc;
using Bitfinex.API.Abstractions;
using Bitfinex.API.Models;
using Bitfinex.API.Models.Requests;
using static BitfinexVendor.Misc.Constants;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using Message = TradingPlatform.BusinessLayer.Integration.Message;

#pragma warning disable CS0618

namespace BitfinexVendor
{
    // Vendor
    internal class BitfinexMarketDataVendor : BitfinexInternalVendor
    {
        /// <summary>
        /// Each ticker quote is passed to CollectBidAsk, and each live trade is then given the flag
        /// that CalculateAggressorFlag returns from the bid/ask seen so far. It is created only in
        /// the constructor and disposed in Disconnect.
        /// </summary>
        private readonly AggressorFlagCalculator aggressorFlagCalculator;
        /// <summary>
        /// Holds the continuation of the running derivative status refresh. CallbackFirstData
        /// starts a new refresh only while this is null, and onUpdateDerivativesStatusCompleted
        /// sets it back to null.
        /// </summary>
        private Task? updateDerivativesStatusTask;
        
        #region TradingPlatform.BusinessLayer

        public BitfinexMarketDataVendor()
        {
            aggressorFlagCalculator = new AggressorFlagCalculator();
        }

        /// <summary>
        /// Запрос на подключение.
        /// </summary>
        /// <param name="parameters">параметры</param>
        /// <returns>результатом может быть сообщение об ошибке или об успешном подключении</returns>
        public override ConnectionResult Connect(ConnectRequestParameters parameters)
        {
            // The base connection runs first; any state other than Success is returned unchanged,
            // so none of the REST loads below happen.
            var result = base.Connect(parameters);
            if (result.State != ConnectionState.Success)
                return result;

            // The same token is passed to every load and checked after each one, so a cancellation
            // between steps returns a Cancelled result instead of a partly filled Context reported
            // as success.
            var cancellation = parameters.CancellationToken;
            string message;

            // получение метаинформации
            {
                // The response is nested; only its first element holds the [asset, label] pairs.
                // Labels are written before the error check: a failed load (null) gives no labels.
                var configLabels = reLoad(() => Api.PublicRestApiV2.GetConfigs<string[][][]>(
                        isMerged: false,
                        incomplete: false,
                        configType: "label",
                        cancellation: cancellation),
                    cancellation,
                    out message)?[0] ?? [];

                // Each entry is read as [asset, label], so it needs at least two elements.
                // Assignment by index means a repeated asset keeps the last label seen.
                foreach (var label in configLabels)
                    Context.AssetLabels[label[0]] = label[1];

                // reLoad reports failure through its out message; any non-empty text turns the
                // whole connection into a failure with that text.
                if (!string.IsNullOrEmpty(message))
                    return ConnectionResult.CreateFail(message);

                if (cancellation.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(Localization.Cancelled);
            }

            // получение символов
            var symbols = reLoad(() => Api.RestApiV1.GetSymbolDetails(cancellation), cancellation, out message);
            // The symbol details load follows the same rule: a message means failure, and the
            // cancellation check comes after it.
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            if (cancellation.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Localization.Cancelled);

            // Keys are the symbol prefix plus the pair. This is the same form as the MessageSymbol
            // ids built in createMessageSymbol, which look up DerivativeStatusMap by that id.
            foreach (var symbol in symbols)
                Context.Symbols.Add(Localization.SymbolKeyPrefix + symbol.Pair, symbol);

            // получение производных инструментов
            {
                // Unlike the label load, this response is nested one level less. Only its first
                // element, the list of derivative pairs, is used below.
                var derivatives = reLoad(() => Api.PublicRestApiV2.GetConfigs<string[][]>(
                        isMerged: false,
                        incomplete: false,
                        configType: "pub:list:pos:sym",
                        cancellation: cancellation),
                    cancellation,
                    out message);
                if (!string.IsNullOrEmpty(message))
                    return ConnectionResult.CreateFail(message);

                if (cancellation.IsCancellationRequested)
                    return ConnectionResult.CreateCancelled(Localization.Cancelled);

                // Context.Derivatives decides in createMessageSymbol whether a pair gets
                // derivative naming, no product asset and the DerivativeCurrencies type.
                foreach (var derivative in derivatives[0])
                    Context.Derivatives.Add(derivative);
            }

            // получение статусов производных инструментов
            var derivativeStatues = reLoad(() => Api.PublicRestApiV2.GetDerivativesStatus(cancellation), cancellation,
                out message);
            // Statuses load last but one. Failure here also discards everything loaded so far as a
            // failed connection.
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            if (cancellation.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Localization.Cancelled);

            // Entries are keyed by the status symbol and overwritten on repeats.
            // updateDerivativesStatus later refreshes the same map.
            foreach (var derivativeStatus in derivativeStatues)
                Context.DerivativeStatusMap[derivativeStatus.Symbol] = derivativeStatus;

            // получение тикеров
            var tickers = reLoad(() => Api.PublicRestApiV2.GetTickers(cancellation), cancellation, out message);
            if (!string.IsNullOrEmpty(message))
                return ConnectionResult.CreateFail(message);

            if (cancellation.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Localization.Cancelled);

            // Tickers are handed to the Context only after all earlier loads succeeded. Success is
            // returned only when all five loads passed their checks.
            Context.UpdateTickers(tickers);

            return ConnectionResult.CreateSuccess();
        }

        /// <summary>
        /// Вызывается после подключения который выполняется в отдельном потоке.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            // The websocket handlers are attached before base.OnConnected runs, so data arriving
            // from then on reaches publicWS_NewData and publicWS_Error.
            Api.PublicWebSocketApi.NewData += publicWS_NewData;
            Api.PublicWebSocketApi.Error += publicWS_Error;
            
            base.OnConnected(token);
        }

        /// <summary>
        /// Запрос на отключение.
        /// </summary>
        public override void Disconnect()
        {
            // The base disconnect runs first. The handlers are then detached only when the
            // websocket API object exists, so a vendor that never fully connected does not fail
            // here.
            base.Disconnect();

            if (Api.PublicWebSocketApi != null)
            {
                Api.PublicWebSocketApi.NewData -= publicWS_NewData;
                Api.PublicWebSocketApi.Error -= publicWS_Error;
            }

            // Only Symbols is cleared here, so the next Connect can Add the same keys again. The
            // calculator is disposed right after.
            Context.Symbols.Clear();
            aggressorFlagCalculator.Dispose();
        }

        /// <summary>
        /// Запрос получения символов.
        /// </summary>
        /// <param name="token">токен</param>
        /// <returns>символы</returns>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            // One MessageSymbol is built for each stored pair that splits into two asset ids.
            // Pairs that fail to split are skipped without logging here, while GetAssets logs
            // them.
            var result = new List<MessageSymbol>();

            foreach (var item in Context.Symbols)
            {
                var details = item.Value;

                if (!BitfinexContext.TryParseAssets(details.Pair, out var leftAssetId, out var rightAssetId))
                    continue;

                // The label, derivative and status maps filled during Connect must already be
                // populated, because createMessageSymbol reads all three.
                var symbol = createMessageSymbol(details, leftAssetId, rightAssetId);
                result.Add(symbol);

                // This seeds the pair with 0, so the first quote or trade passes the time check
                // unchanged; a pair seen again (symbols requested again) keeps its time.
                Context.LastTradeTimes.TryAdd(details.Pair, 0);
            }

            return result;
        }

        /// <summary>
        /// Запрос получения типов символов.
        /// </summary>
        /// <param name="token">токен</param>
        /// <returns>типы символов</returns>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            // These are the two values createMessageSymbol assigns: Crypto for plain pairs and
            // DerivativeCurrencies for pairs in Context.Derivatives.
            return new MessageSymbolTypes
            {
                SymbolTypes = new List<SymbolType>
                {
                    SymbolType.Crypto,
                    SymbolType.DerivativeCurrencies
                }
            };
        }

        /// <summary>
        /// Запрос получения информации о валюте.
        /// </summary>
        /// <param name="token">токен</param>
        /// <returns>валюты</returns>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // Each valid pair adds two assets. An asset used in several pairs is added once per
            // pair, because the list is not deduplicated.
            var result = new List<MessageAsset>();

            foreach (var item in Context.Symbols)
            {
                var details = item.Value;

                if (!BitfinexContext.TryParseAssets(details.Pair, out var symbolLeftId, out var symbolRightId))
                {
                    // Unparsable pairs are logged with the invalid-symbol text and contribute no
                    // assets.
                    Core.Instance.Loggers.Log(Localization.InvalidSymbol + details.Pair);
                    continue;
                }

                var asset = createMessageAsset(symbolLeftId);
                result.Add(asset);

                asset = createMessageAsset(symbolRightId);
                result.Add(asset);
            }

            return result;
        }

        /// <summary>
        /// Запрос получения бирж.
        /// </summary>
        /// <param name="token">токен</param>
        /// <returns>биржи</returns>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            // Only one exchange is reported. Its id "1" is the same ExchangeId that
            // createMessageSymbol puts on every symbol.
            return new List<MessageExchange>
            {
                new()
                {
                    Id = 1.ToString(),
                    ExchangeName = Localization.ExchangeName
                }
            };
        }

        /// <summary>
        /// Правила сопоставления с другими провайдерами информации о финансовых инструментах.
        /// </summary>
        /// <param name="token">токен</param>
        /// <returns>правила</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // A single rule is returned, named by the localization constant, with its value set to
            // false.
            return new List<MessageRule>
            {
                new()
                {
                    Name = Localization.GLOBALSYMBOLUSEDEFAULTALGORITHM,
                    Value = false
                }
            };
        }

        /// <summary>
        /// Запрос на подписку на котировки.
        /// <para>Чаще всего <see cref="VendorType.Feed"/>.</para> 
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // Only Quote, Level2 and Last map to stream keys. Any other subscribe type gives null,
            // and the method returns without contacting the websocket.
            var streamKey = parameters.SubscribeType switch
            {
                SubscribeQuoteType.Quote => STREAM_KEY_SUBSCRIBE_TICK,
                SubscribeQuoteType.Level2 => STREAM_KEY_SUBSCRIBE_DEPTH,
                SubscribeQuoteType.Last => STREAM_KEY_SUBSCRIBE_TRADES,
                _ => null
            };
            if (string.IsNullOrEmpty(streamKey))
                return;

            // A subscription error is not thrown. Its message is pushed to the platform as a
            // refused deal ticket.
            Api.PublicWebSocketApi.Subscribe(streamKey, parameters.SymbolId, parameters.CancellationToken, out var message);
            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));
        }

        /// <summary>
        /// Запрос на отписку от котировок.
        /// <para>Чаще всего <see cref="VendorType.Feed"/>.</para> 
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            // The same mapping as in SubscribeSymbol, so a stream is unsubscribed under the key it
            // was subscribed with.
            var streamKey = parameters.SubscribeType switch
            {
                SubscribeQuoteType.Quote => STREAM_KEY_SUBSCRIBE_TICK,
                SubscribeQuoteType.Level2 => STREAM_KEY_SUBSCRIBE_DEPTH,
                SubscribeQuoteType.Last => STREAM_KEY_SUBSCRIBE_TRADES,
                _ => null
            };
            if (string.IsNullOrEmpty(streamKey))
                return;

            Api.PublicWebSocketApi.Unsubscribe(streamKey, parameters.SymbolId, parameters.CancellationToken,
                out var message);
            // As in SubscribeSymbol, an error text is pushed as a refused deal ticket.
            if (!string.IsNullOrEmpty(message))
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(message));
        }

        /// <summary>
        /// Метаинформация о историческом фиде.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation)
        {
            // The periods listed here are the ones the switch in LoadHistory maps to explicit
            // range constants; only MONTH1 relies on the switch's default branch. Tick history is
            // requested in steps of ten days.
            var metadata = new HistoryMetadata
            {
                AllowedAggregations = new[]
                {
                    Localization.HistoryAggregationTick, Localization.HistoryAggregationTime
                },
                AllowedPeriodsHistoryAggregationTime = new[]
                {
                    Period.MIN1, Period.MIN5, Period.MIN15, Period.MIN30, Period.HOUR1, Period.HOUR3, Period.HOUR6,
                    Period.HOUR12, Period.DAY1, new Period(BasePeriod.Day, 7), new Period(BasePeriod.Day, 14),
                    Period.MONTH1
                },
                AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last },
                AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last },
                DownloadingStep_Tick = TimeSpan.FromDays(10)
            };

            return metadata;
        }

        /// <summary>
        /// Запрос истории.
        /// </summary>
        /// <param name="requestParameters">параметры запроса</param>
        /// <returns>историю</returns>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var result = new List<IHistoryItem>();

            var symbolId = requestParameters.SymbolId;
            // The DateTimeOffset constructor uses the DateTime's Kind: a Utc value gets a zero
            // offset, and a Local or Unspecified value is read as local time before the conversion
            // to Unix milliseconds.
            var timeBegin = new DateTimeOffset(requestParameters.FromTime).ToUnixTimeMilliseconds();
            var timeEnd = new DateTimeOffset(requestParameters.ToTime).ToUnixTimeMilliseconds();
            var cancellation = requestParameters.CancellationToken;

            // Pages arrive newest range first. Stacking them lets the final loop emit the oldest
            // page first.
            var downloadResults = new Stack<List<IHistoryItem>>();
            
            switch (requestParameters.Aggregation)
            {
                // Tick
                case HistoryAggregationTick:
                {
                    // Only this copy of the end moves while paging, so timeBegin and timeEnd keep
                    // the requested range for populateOpenInterest.
                    var tradesTimeEnd = timeEnd;
                    while (timeBegin <= tradesTimeEnd)
                    {
                        // The out message is discarded. A null or empty page simply ends paging,
                        // and whatever was fetched before that is still returned.
                        var trades = reLoad(() => Api.PublicRestApiV2.GetTrades(symbolId, timeBegin, tradesTimeEnd, cancellation),
                            cancellation, out _, true, true);

                        if (trades == null || trades.Length == 0)
                            break;

                        // Each trade becomes a HistoryItemLast with its millisecond timestamp
                        // converted to UTC ticks and an unsigned volume.
                        var historyItems = trades.Select(IHistoryItem (x) => createHistoryItemLast(x)).ToList();
                        downloadResults.Push(historyItems);

                        // The next page ends 1 ms before the oldest trade of this page, so that
                        // trade is not fetched again. This assumes each page comes back newest
                        // first, so Last() is the oldest trade. The loop stops on an empty page,
                        // and also once the window ends before timeBegin (both ends are included).
                        tradesTimeEnd = trades.Last().Timestamp - 1;
                    }

                    break;
                }
                // Time
                case HistoryAggregationTime tHistoryAggregationTime:
                {
                    // The exact tick length of the requested period picks the candle range
                    // constant. Any length not listed, including a month, falls to
                    // rangePeriod_1mo.
                    var timeFrame = tHistoryAggregationTime.Period.Ticks switch
                    {
                        TimeSpan.TicksPerMinute * 1 => rangePeriod_1m,
                        TimeSpan.TicksPerMinute * 5 => rangePeriod_5m,
                        TimeSpan.TicksPerMinute * 15 => rangePeriod_15m,
                        TimeSpan.TicksPerMinute * 30 => rangePeriod_30m,
                        TimeSpan.TicksPerHour * 1 => rangePeriod_1h,
                        TimeSpan.TicksPerHour * 3 => rangePeriod_3h,
                        TimeSpan.TicksPerHour * 6 => rangePeriod_6h,
                        TimeSpan.TicksPerHour * 12 => rangePeriod_12h,
                        TimeSpan.TicksPerDay * 1 => rangePeriod_1d,
                        TimeSpan.TicksPerDay * 7 => rangePeriod_1w,
                        TimeSpan.TicksPerDay * 14 => rangePeriod_2w,
                        _ => rangePeriod_1mo
                    };

                    // The period length in milliseconds is used to step the window back by one
                    // candle at a time.
                    var rangeFactor = tHistoryAggregationTime.Period.Ticks / TimeSpan.TicksPerMillisecond;
                    var candlesTimeEnd = timeEnd;
                    while (timeBegin <= candlesTimeEnd)
                    {
                        // Like trade paging, a failed or empty candle request ends the loop with
                        // the pages gathered so far.
                        var candles = reLoad(() => Api.PublicRestApiV2.GetCandles(symbolId, timeFrame, timeBegin, candlesTimeEnd,
                            cancellation), cancellation, out _, true, true);

                        if (candles == null || candles.Length == 0)
                            break;

                        var historyItems = candles.Select(IHistoryItem (x) => createHistoryItemBar(x)).ToList();
                        downloadResults.Push(historyItems);

                        // The window shrinks by one whole period (rangeFactor) instead of 1 ms, so
                        // the oldest candle of this page is not fetched again; a candle starting at
                        // timeBegin is still fetched (both ends are included). Example:
                        // for a 5-minute period, rangeFactor is 300000, so the next end is the
                        // oldest candle's time minus 300000 ms.
                        candlesTimeEnd = candles.Last().Timestamp - rangeFactor;
                    }

                    break;
                }
                // Unknown
                default:
                {
                    // An aggregation that is neither tick nor time returns an empty list without
                    // any request.
                    return result;
                }
            }

            // Pages are popped oldest first and each page is read backwards, which gives ascending
            // time. Example: pages [t9,t8,t7] then [t6,t5] are pushed in that order. Popping gives
            // t5,t6 first and then t7,t8,t9.
            while (downloadResults.Count > 0)
            {
                var items = downloadResults.Pop();
                for (var i = items.Count - 1; i >= 0; i--)
                    result.Add(items[i]);
            }

            // Open interest is added only for non-crypto symbols with at least one item. It uses
            // the original requested range, not the narrowed paging ends.
            if (result.Any() && requestParameters.Symbol.SymbolType != SymbolType.Crypto)
                populateOpenInterest(symbolId, timeBegin, timeEnd, result, cancellation);

            return result;
        }

        /// <summary>
        /// Дозаполняет историю OpenInterest данных.
        /// <para>Необходимо только для производных инструментов.</para> 
        /// </summary>
        private void populateOpenInterest(
            string symbol,
            long timeBegin,
            long timeEnd,
            IList<IHistoryItem> historyItems,
            CancellationToken cancellation)
        {
            // The status items are enumerated lazily. Requests are sent only as the loop below
            // asks for more, and an early return stops further pages being fetched.
            var statusItems = getDerivativeStatusItems(symbol, timeBegin, timeEnd, cancellation);

            // Despite its name, this is an index into historyItems. It starts at the newest item
            // and only decreases, so each history item is visited at most once.
            var lastPopulatedTime = historyItems.Count - 1;
            IHistoryItem? lastPopulatedItem = null;

            // The walk expects statuses newest first. Example with items at 10, 20 and 30 and
            // statuses at 35, 25, 22 and 12: status 35 fills item 30, and status 25 fills item 20.
            // Status 22 is skipped because it is not older than item 20. Status 12 fills item 10.
            foreach (var statusItem in statusItems)
            {
                if (!statusItem.OpenInterest.HasValue)
                    continue;

                // пока не наступило время текущего statusItem или пока не перепробовали все historyItems
                if (lastPopulatedItem != null && statusItem.Timestamp >= lastPopulatedItem.TimeLeft)
                    continue;

                // Once every history item has been visited, the remaining statuses are not read.
                if (lastPopulatedTime < 0)
                    return;

                // The post-decrement takes the current index and then moves it one item older.
                var historyItem = historyItems[lastPopulatedTime--];
                // An item that starts after this status is used up without a value, and the same
                // status moves on to the next older item. As a result, some history items can keep
                // no open interest.
                while (statusItem.Timestamp < historyItem.TimeLeft)
                {
                    // The same end check inside the skip loop stops the method once items run out
                    // while searching for one old enough for this status.
                    if (lastPopulatedTime < 0)
                        return;
                    historyItem = historyItems[lastPopulatedTime--];
                }
                
                // The item gets this status's value. Older statuses that fall inside the same item
                // are skipped by the check above, so each item keeps the newest value.
                populateOpenInterest(historyItem, statusItem.OpenInterest.Value);
                lastPopulatedItem = historyItem;
            }
        }

        /// <summary>
        /// Dолучает историю изменений свойств производных инструментов.
        /// </summary>
        private IEnumerable<BitfinexDerivativeStatus> getDerivativeStatusItems(
            string symbol,
            long timeBegin,
            long timeEnd,
            CancellationToken cancellation)
        {
            // Each pass requests up to 5000 statuses between timeBegin and the current end and
            // yields them in order. The next pass ends 1 ms before the last item returned.
            while (true)
            {
                var items = reLoad(() =>
                        {
                            var request = new BitfinexDerivativeStatusHistoryRequest
                            {
                                Start = timeBegin,
                                End = timeEnd,
                                Limit = 5000
                            };

                            return Api.PublicRestApiV2.GetDerivativesStatusHistory(symbol, request, cancellation);
                        },
                        cancellation, out _, true, true);

                // A failed request (null) ends the sequence quietly. Items already yielded stay
                // applied.
                if (items == null)
                    yield break;

                foreach (var item in items)
                    yield return item;

                var lastItem = items.LastOrDefault();
                // An empty page also ends the sequence, so no request with the same window
                // repeats.
                if (lastItem == null)
                    yield break;

                timeEnd = new DateTimeOffset(lastItem.Timestamp.AddMilliseconds(-1)).ToUnixTimeMilliseconds();
                // A page shorter than 5000 is taken as the final one. Paging also stops when the
                // window has closed to timeBegin or beyond.
                if (items.Length != 5000 || timeBegin >= timeEnd)
                    yield break;
            }
        }

        #endregion Vendor

        #region BroadcastProvider

        /// <summary>
        /// Создает <see cref="MessageAsset"/> для указанного символа
        /// </summary>
        private MessageAsset createMessageAsset(string asset)
        {
            // Id and name are both the raw asset id. USD gets a 0.01 minimum change, and every
            // other asset gets 0.00000001.
            return new MessageAsset
            {
                Id = asset,
                Name = asset,
                // Размер шага цены в минимальной валюте объема
                MinimumChange = asset == BitfinexVendor.Misc.Constants.Currencies.USD ? 0.01 : 0.00000001
            };
        }

        /// <summary>
        /// Создает <see cref="MessageSymbol"/> для указанного символа
        /// </summary>
        private MessageSymbol createMessageSymbol(
            BitfinexSymbolDetails item,
            string leftAssetId,
            string rightAssetId)
        {
            // Without a label from the config load, the raw asset id is used in the description.
            var leftAssetLabel = leftAssetId;
            var rightAssetLabel = rightAssetId;

            // получение лейблов
            {
                if (Context.AssetLabels.TryGetValue(leftAssetId, out var leftLabel))
                    leftAssetLabel = leftLabel;
                if (Context.AssetLabels.TryGetValue(rightAssetId, out var rightLabel))
                    rightAssetLabel = rightLabel;
            }

            // Whether the pair is in the derivative list drives the name, description, product
            // asset and symbol type below.
            var isDerivative = Context.Derivatives.Contains(item.Pair);
            var leftAssetName = BitfinexContext.GetAssetName(leftAssetId);
            var rightAssetName = BitfinexContext.GetAssetName(rightAssetId);

            // функция вычисляющая описание символа
            string calculateDescription()
            {
                if (isDerivative)
                {
                    // For derivatives, the right asset name is left out whenever it already starts
                    // with the name token, so the token does not appear twice.
                    return !rightAssetName.StartsWith(Localization.SymbolNameToken)
                        ? leftAssetName + Localization.SymbolDescriptionUnderscoreToken + rightAssetName +
                          Localization.SymbolNameToken
                        : leftAssetName + Localization.SymbolNameToken;
                }

                // Non-derivative descriptions use the labels, not the asset names, joined by the
                // slash token.
                return leftAssetLabel + Localization.SymbolDescriptionSlashToken + rightAssetLabel;
            }

            // функция вычисляющая имя символа
            string calculateName()
            {
                if (isDerivative)
                {
                    // Derivative names follow the same rule as their descriptions but end in
                    // "_Inverse" instead of the name token.
                    return !rightAssetName.StartsWith(Localization.SymbolNameToken)
                        ? leftAssetName + Localization.SymbolDescriptionUnderscoreToken + rightAssetName + "_Inverse"
                        : leftAssetName + "_Inverse";
                }

                return leftAssetName + Localization.SymbolDescriptionUnderscoreToken +
                       rightAssetName;
            }

            // The id is the prefix plus the pair, matching the keys of Context.Symbols, and this
            // is the id used for the DerivativeStatusMap lookup below. Derivatives get no product
            // asset id.
            var symbol = new MessageSymbol(Localization.SymbolKeyPrefix + item.Pair)
            {
                AllowCalculateRealtimeChange = false,
                AllowCalculateRealtimeVolume = false,
                AllowCalculateRealtimeTrades = false,
                AllowCalculateRealtimeTicks = false,
                AllowAbbreviatePriceByTickSize = true,

                Description = calculateDescription(),
                ExchangeId = 1.ToString(),
                HistoryType = HistoryType.Last,
                LotSize = 1,
                LotStep = 0.00000001,
                NotionalValueStep = 0.00000001,
                MinLot = item.MinimumOrderSize,
                MaxLot = item.MaximumOrderSize,
                Name = calculateName(),
                ProductAssetId = isDerivative ? null : leftAssetId,
                QuotingCurrencyAssetID = rightAssetId,
                SymbolType = isDerivative ? SymbolType.DerivativeCurrencies : SymbolType.Crypto,
                VolumeType = SymbolVolumeType.Base,
                QuotingType = SymbolQuotingType.MinimalIncrement,
                DeltaCalculationType = DeltaCalculationType.Derivative,
                VariableTickList = new List<VariableTick>
                {
                    // Modifies step on Price axis (represents the smallest possible step between prices)
                    new(Math.Pow(10, -Context.GetSymbolPrecision(item.Pair)), 1)
                }
            };

            // The margin entry is always present and shows whether margin is allowed. Initial and
            // minimum margin entries follow only when it is.
            symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>
            {
                new()
                {
                    GroupInfo = Localization.Group,
                    SortIndex = 100,
                    Id = Localization.Margin,
                    NameKey = loc.key(Localization.Margin),
                    ToolTipKey = loc.key(Localization.Margin),
                    DataType = ComparingType.Text,
                    Value = item.AllowMargin,
                    Hidden = false
                }
            };

            if (item.AllowMargin)
            {
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = Localization.Group,
                    SortIndex = 110,
                    Id = Localization.InitialMargin,
                    NameKey = loc.key(Localization.InitialMargin),
                    ToolTipKey = loc.key(Localization.InitialMargin),
                    DataType = ComparingType.Percentage,
                    Value = item.InitialMargin,
                    Hidden = false
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    GroupInfo = Localization.Group,
                    SortIndex = 120,
                    Id = Localization.MinimumMargin,
                    NameKey = loc.key(Localization.MinimumMargin),
                    ToolTipKey = loc.key(Localization.MinimumMargin),
                    DataType = ComparingType.Percentage,
                    Value = item.MinimumMargin,
                    Hidden = false
                });
            }

            // When a status exists for this symbol id, seven futures entries are appended to the
            // futures group, ordered by sort index 10 through 70.
            if (Context.DerivativeStatusMap.TryGetValue(symbol.Id, out var derivativeStatus))
            {
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesCategory,
                    NameKey = loc.key(Localization.InsuranceFundBalance),
                    ToolTipKey = loc.key(Localization.InsuranceFundBalanceToolTip),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 10,
                    DataType = ComparingType.Percentage,
                    Value = derivativeStatus.InsuranceFundBalance
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesTime,
                    NameKey = loc.key(Localization.NexFundingTimestamp),
                    ToolTipKey = loc.key(Localization.NextFundingTimestampToolTip),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 20,
                    DataType = ComparingType.DateTime,
                    Value = derivativeStatus.NextFundingTimestamp,
                    FormattingDescription =
                        new DateTimeFormattingDescription(derivativeStatus.NextFundingTimestamp)
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesAccrued,
                    NameKey = loc.key(Localization.NextFundingAccrued),
                    ToolTipKey = loc.key(Localization.NextFundingAccruedToolTip),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 30,
                    DataType = ComparingType.Percentage,
                    Value = derivativeStatus.NextFundingAccrued
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesSteps,
                    NameKey = loc.key(Localization.NextFundingSteps),
                    ToolTipKey = loc.key(Localization.NextFundingStepsToolTip),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 40,
                    DataType = ComparingType.Number,
                    Value = derivativeStatus.NextFundingStep
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesFundingFactor,
                    NameKey = loc.key(Localization.CurrentFunding),
                    ToolTipKey = loc.key(Localization.CurrentFundingToolTip),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 50,
                    DataType = ComparingType.Percentage,
                    Value = derivativeStatus.CurrentFunding
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesMinClamp,
                    NameKey = loc.key(Localization.FuturesMinClampTitle),
                    ToolTipKey = loc.key(Localization.FuturesMinClampHint),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 60,
                    DataType = ComparingType.Percentage,
                    Value = derivativeStatus.ClampMin
                });
                symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                {
                    Id = Localization.FuturesMaxClamp,
                    NameKey = loc.key(Localization.FuturesMaxClampTitle),
                    ToolTipKey = loc.key(Localization.FuturesMaxClampHint),
                    GroupInfo = Localization.FuturesGroup,
                    SortIndex = 70,
                    DataType = ComparingType.Percentage,
                    Value = derivativeStatus.ClampMax
                });
            }

            return symbol;
        }

        /// <summary>
        /// Создает <see cref="DayBar"/> для указанного символа
        /// </summary>
        private DayBar createDayBar(BitfinexTicker ticker)
        {
            // The bar is stamped with the current platform UTC time, not a ticker time. The daily
            // change fraction is scaled to percent, so 0.0125 becomes 1.25.
            return new DayBar(
                symbol: ticker.Pair,
                time: Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                Change = (double)ticker.DailyChange,
                ChangePercentage = (double)(ticker.DailyChangePercent * 100),
                High = (double)ticker.High,
                Low = (double)ticker.Low,
                Volume = (double)ticker.Volume,
                OpenInterest = getSymbolOpenInterest(ticker.Pair)
            };
        }

        /// <summary>
        /// Создает <see cref="DayBar"/> для указанного символа
        /// </summary>
        private DayBar createDayBar(BitfinexTrade trade)
        {
            // This overload is used only for snapshot trades. The signed trade amount becomes an
            // unsigned last size, and open interest is NaN when no status is known.
            return new DayBar(
                symbol: trade.Pair,
                time: DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).UtcDateTime)
            {
                Last = (double)trade.Price,
                LastSize = (double)Math.Abs(trade.Amount),
                OpenInterest = getSymbolOpenInterest(trade.Pair)
            };
        }
        
        private DayBar createDayBar(BitfinexDerivativeStatus derivativeStatus)
        {
            // Missing open interest or mark price become NaN instead of zero.
            return new DayBar(
                symbol: derivativeStatus.Symbol,
                time: Core.Instance.TimeUtils.DateTimeUtcNow)
            {
                OpenInterest = derivativeStatus.OpenInterest ?? double.NaN,
                Mark = derivativeStatus.MarkPrice ?? double.NaN
            };
        }

        /// <summary>
        /// Создает <see cref="Quote"/> для указанного символа
        /// </summary>
        private Quote createQuote(BitfinexTicker ticker)
        {
            // Quotes are stamped with the local platform clock, which is then pushed forward if
            // needed to stay after the pair's last recorded time.
            var time = Core.Instance.TimeUtils.DateTimeUtcNow;

            // workaround для того чтоб разные котировки не существовали в одно и то же время
            if (Context.LastTradeTimes.TryGetValue(ticker.Pair, out var timeStamp) && time.Ticks <= timeStamp)
                time = new DateTime(timeStamp + 1, DateTimeKind.Utc);

            // The stored time is shared with createLast. For example, if the last stored value is
            // 1000 ticks and now is also 1000, the quote gets 1001 and 1001 is stored.
            Context.LastTradeTimes[ticker.Pair] = time.Ticks;

            return new Quote(
                symbol: ticker.Pair,
                bid: (double)ticker.Bid,
                bidSize: (double)ticker.BidSize,
                ask: (double)ticker.Ask,
                askSize: (double)ticker.AskSize,
                time: time);
        }

        /// <summary>
        /// Создает <see cref="DOMQuote"/> для указанного символа
        /// </summary>
        private static DOMQuote createDomQuote(IReadOnlyCollection<BitfinexBookItem> items)
        {
            // The items must not be empty, because First() throws on an empty collection. The
            // first item's pair is used for every level.
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            var symbol = items.First().Pair;

            // A positive amount is a bid and a negative amount is an ask. A zero amount falls into
            // neither side, and both sides are sorted by ascending price.
            var orderedBids = items
                .Where(x => x.Amount > 0)
                .OrderBy(x => x.Price);

            var orderedAsks = items
                .Where(x => x.Amount < 0)
                .OrderBy(x => x.Price);

            var result = new DOMQuote(symbol, now);

            foreach (var item in orderedBids)
            {
                // Each level's name is built from its price, so one price maps to one level name.
                var level2QuoteName = $"{Localization.Level2}{item.Price}";
                var price = (double)item.Price;
                // A level with a zero count is sent with zero volume whatever its amount.
                var volume = item.Count == 0 ? 0 : Math.Abs((double)item.Amount);

                var level2Quote = new Level2Quote(QuotePriceType.Bid, symbol, level2QuoteName, price, volume, now);
                result.Bids.Add(level2Quote);
            }

            foreach (var item in orderedAsks)
            {
                var level2QuoteName = $"{Localization.Level2}{item.Price}";
                var price = (double)item.Price;
                // The ask side uses the same zero-count rule as the bid side. The absolute value
                // turns negative ask amounts into positive volumes.
                var volume = item.Count == 0 ? 0 : Math.Abs((double)item.Amount);

                var level2Quote = new Level2Quote(QuotePriceType.Ask, symbol, level2QuoteName, price, volume, now);
                result.Asks.Add(level2Quote);
            }

            return result;
        }

        /// <summary>
        /// Создает <see cref="Level2Quote"/> для указанного символа
        /// </summary>
        private static Level2Quote createLevel2Quote(BitfinexBookItem item)
        {
            // Unlike in createDomQuote, a zero amount is not dropped here: it is treated as an
            // Ask.
            var priceType = item.Amount > 0 ? QuotePriceType.Bid : QuotePriceType.Ask;
            var symbol = item.Pair;
            var level2QuoteName = $"{Localization.Level2}{item.Price}";
            var price = (double)item.Price;
            var volume = item.Count == 0 ? 0 : Math.Abs((double)item.Amount);
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;

            // The level is marked Closed when its volume is zero, which happens for a zero count
            // or a zero amount.
            return new Level2Quote(priceType, symbol, level2QuoteName, price, volume, now)
            {
                Closed = volume == 0
            };
        }

        /// <summary>
        /// Создает <see cref="Last"/> для указанного символа
        /// </summary>
        private Last createLast(BitfinexTrade trade)
        {
            // The timestamp is in milliseconds, as for history items.
            var time = DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).UtcDateTime;

            // workaround для того чтоб разные котировки не существовали в одно и то же время
            if (Context.LastTradeTimes.TryGetValue(trade.Pair, out var timeStamp) && time.Ticks <= timeStamp)
                time = new DateTime(timeStamp + 1, DateTimeKind.Utc);

            // The stored time is shared with createQuote. Trades and quotes of one pair therefore
            // get strictly increasing times across both kinds.
            Context.LastTradeTimes[trade.Pair] = time.Ticks;
            
            return new Last(
                symbol: trade.Pair,
                price: (double)trade.Price,
                volume: Math.Abs((double)trade.Amount),
                time: time)
            {
                // The trade id goes with the message as text. Open interest comes from the current
                // status map, not from the trade.
                TradeId = trade.Id.ToString(),
                OpenInterest = getSymbolOpenInterest(trade.Pair)
            };
        }

        /// <summary>
        /// Создает <see cref="IHistoryItem"/> для указанного элемента истории
        /// </summary>
        private static IHistoryItem createHistoryItemLast(BitfinexTrade trade)
        {
            // Unlike createLast, history items keep the exchange timestamp as it is and do not
            // touch LastTradeTimes.
            return new HistoryItemLast
            {
                TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).UtcDateTime.Ticks,
                Price = (double)trade.Price,
                Volume = Math.Abs((double)trade.Amount)
            };
        }

        /// <summary>
        /// Создает <see cref="IHistoryItem"/> для указанного элемента истории
        /// </summary>
        private static IHistoryItem createHistoryItemBar(BitfinexCandle candle)
        {
            // Candle prices and volume are converted to double. The bar's left time is the candle
            // timestamp in UTC ticks.
            return new HistoryItemBar
            {
                TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(candle.Timestamp).UtcDateTime.Ticks,
                Open = (double)candle.Open,
                High = (double)candle.High,
                Low = (double)candle.Low,
                Close = (double)candle.Close,
                Volume = (double)candle.Volume
            };
        }

        /// <summary>
        /// Обновляет статусы производных инструментов и отсылает в платформу сообщения об этом.
        /// </summary>
        private void updateDerivativesStatus()
        {
            // The vendor-wide GlobalCancellation is used, because this runs in a background task
            // after Connect has returned.
            var items = reLoad(() => Api.PublicRestApiV2.GetDerivativesStatus(GlobalCancellation), GlobalCancellation,
                out var message);

            // On a load error, the message is logged with the system level and no status or symbol
            // is updated.
            if (!string.IsNullOrEmpty(message))
            {
                Core.Instance.Loggers.Log(Localization.ErrorUpdatingDerivativesStatus + message, LoggingLevel.System,
                    Localization.OtherSourceCategory);
                return;
            }

            foreach (var item in items)
            {
                // Each status has its own try block, so an exception for one symbol is logged and
                // the rest are still processed.
                try
                {
                    // The map is updated even for statuses whose symbol is not among
                    // Context.Symbols, so open interest lookups still see them.
                    Context.DerivativeStatusMap[item.Symbol] = item;
                    if (!Context.Symbols.TryGetValue(item.Symbol, out var details))
                        continue;

                    // Re-sending the symbol refreshes its futures entries from the new status. The
                    // day bar with open interest and mark price goes out only for known symbols.
                    if (BitfinexContext.TryParseAssets(details.Pair, out var leftAssetId, out var rightAssetId))
                        PushMessage(createMessageSymbol(details, leftAssetId, rightAssetId));

                    PushMessage(createDayBar(item));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc,
                        Localization.FormatErrorMessage(nameof(updateDerivativesStatus), item.Symbol),
                        LoggingLevel.System);
                }
            }
        }

        /// <summary>
        /// Возвращает текущее значение OpenInterest для указанного символа.
        /// <para>NaN - если данные OpenInterest не доступны для указанного символа.</para>
        /// </summary>
        private double getSymbolOpenInterest(string symbol)
        {
            // NaN stands for no data. This covers both a symbol without a status and a status
            // whose open interest is empty.
            var result = double.NaN;
            if (Context.DerivativeStatusMap.TryGetValue(symbol, out var derivativeStatus))
            {
                if (derivativeStatus.OpenInterest.HasValue)
                    result = derivativeStatus.OpenInterest.Value;
            }

            return result;
        }

        /// <summary>
        /// Обрабатывает события публичного потока новых данных.
        /// </summary>
        private void publicWS_NewData(object? sender, BitfinexEventArgs e)
        {
            // One event can carry several kinds of data. Each non-null part is handled on its own,
            // in the order ticker, book, book item, trade.
            if (e.Ticker is not null)
            {
                var dayBar = createDayBar(e.Ticker);
                PushMessage(dayBar);

                var quote = createQuote(e.Ticker);
                // The quote reaches the calculator before it is pushed, so trades that follow are
                // flagged against the newest bid and ask.
                aggressorFlagCalculator.CollectBidAsk(quote);
                PushMessage(quote);
            }

            if (e.Book is not null)
            {
                var quote = createDomQuote(e.Book);
                PushMessage(quote);
            }

            if (e.BookItem is not null)
            {
                var level2Quote = createLevel2Quote(e.BookItem);
                PushMessage(level2Quote);
            }

            if (e.Trade is not null)
            {
                // Snapshot trades only update the day bar and do not touch LastTradeTimes. Only
                // live trades become Last messages with an aggressor flag.
                if (e.IsSnapshotData)
                {
                    var dayBar = createDayBar(e.Trade);
                    PushMessage(dayBar);
                }
                else
                {
                    var trade = createLast(e.Trade);
                    trade.AggressorFlag = aggressorFlagCalculator.CalculateAggressorFlag(trade);
                    PushMessage(trade);
                }
            }
        }

        /// <summary>
        /// Обрабатывает события публичного потока ошибок.
        /// </summary>
        private protected void publicWS_Error(object? sender, BitfinexErrorEventArgs e)
        {
            // Error events without an exception are ignored. Otherwise the full nested exception
            // message is pushed as a refused deal ticket.
            if (e.Exception == null)
                return;

            PushMessage(MessageDealTicket.CreateRefuseDealTicket(e.Exception.GetFullMessageRecursive()));
        }

        /// <summary>
        /// Вызывается при получении первых данных.
        /// </summary>
        private protected override void CallbackFirstData()
        {
            // A refresh starts only when none is pending, so repeated first-data callbacks do not
            // start overlapping runs from here.
            base.CallbackFirstData();
            
            if (updateDerivativesStatusTask == null)
            {
                updateDerivativesStatusTask = Task.Run(updateDerivativesStatus).ContinueWith(onUpdateDerivativesStatusCompleted);
            }
        }

        /// <summary>
        /// Вызывается при завершении работы функции <see cref="updateDerivativesStatus"/>.
        /// </summary>
        private Task? onUpdateDerivativesStatusCompleted(Task task)
        {
            // Clearing the field lets the next CallbackFirstData start another refresh. The
            // returned value is not used by this class.
            updateDerivativesStatusTask = null;
            return null;
        }

        #endregion BroadcastProvider

        #region History

        /// <summary>
        /// Open interest is written only into trade and bar history items. Any other IHistoryItem
        /// type is left unchanged.
        /// </summary>
        internal static void populateOpenInterest(IHistoryItem historyItem, double openInterest)
        {
            switch (historyItem)
            {
                case HistoryItemLast hil:
                    hil.OpenInterest = openInterest;
                    break;
                case HistoryItemBar hib:
                    hib.OpenInterest = openInterest;
                    break;
            }
        }

        #endregion History
    }
}
