/*
 * Loads historical bars and manages streaming quote subscriptions for the vendor. LoadHistory
 * sends futures to a socket request and every other symbol to a REST chart call. The futures path
 * registers a ResponseWaiter in _histories under a request id from _requestId, then waits while
 * CHART_HISTORY_FUTURES__GET fills that waiter's Response and sets isFinish. Subscriptions keep
 * one symbol set per service in _services, and every subscribe or unsubscribe resends the whole
 * set with a SUBS command. The LEVELONE handlers fill missing quote fields from the last Quote
 * kept in _quotes, then push Quote and DayBar messages.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TDAmeritradeVendor
{
    public sealed partial class TDAmeritradeVendor : Vendor
    {
        /// <summary>
        /// Returns an empty list, not an exception, when the aggregation is not time-based, the
        /// history type is not Last, or the symbol id is not in _symbols. Only the futures path can
        /// throw, for an unsupported base period.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            if (requestParameters.Aggregation is not HistoryAggregationTime period)
            {
                return new List<IHistoryItem>();
            }

            if (period.HistoryType != HistoryType.Last)
            {
                return new List<IHistoryItem>();
            }

            if (!_symbols.TryGetValue(requestParameters.SymbolId, out var symbol))
            {
                return new List<IHistoryItem>();
            }

            IList<IHistoryItem> result;
            // The asset type stored for the symbol picks the route: "FUTURE" goes over the socket
            // and any other type goes over REST.
            if (symbol.assetType == "FUTURE")
            {
                result = F_LoadHistory(requestParameters, symbol);
            }
            else
            {
                result = S_LoadHistory(requestParameters);
            }
            return result;
        }

        #region History
        /// <summary>
        /// Builds a REST chart request from the aggregation. Example: 15-minute bars send period
        /// type "day", frequency type "minute" and frequency 15, with both bounds as Unix
        /// milliseconds.
        /// </summary>
        private IList<IHistoryItem> S_LoadHistory(HistoryRequestParameters requestParameters)
        {
            if (requestParameters.Aggregation is not HistoryAggregationTime aggregation)
            {
                return new List<IHistoryItem>();
            }
            // The DateTimeOffset constructor takes its offset from the DateTime's Kind, so UTC
            // times stay as they are and other kinds are read as local time.
            var response = RestApi.RestApiClient.GetChart(
                requestParameters.SymbolId,
                GetPeriodType(aggregation.Period.BasePeriod),
                GetFrequencyType(aggregation.Period.BasePeriod),
                aggregation.Period.PeriodMultiplier,
                new DateTimeOffset(requestParameters.FromTime).ToUnixTimeMilliseconds(),
                new DateTimeOffset(requestParameters.ToTime).ToUnixTimeMilliseconds(),
                _accessToken
                , requestParameters.CancellationToken
                );
            // A null response and a response flagged empty both give an empty list.
            if (response == null)
            {
                return new List<IHistoryItem>();
            }
            if (response.empty == true)
            {
                return new List<IHistoryItem>();
            }

            // Candles are mapped one by one with ToHistoryItemBar and kept in the order the
            // response lists them.
            return response.candles.Select(c => ToHistoryItemBar(c)).ToList<IHistoryItem>();
        }
        /// <summary>
        /// Sends a CHART_HISTORY_FUTURES GET over the socket and returns the bars that the matching
        /// response handler collects under the same request id.
        /// </summary>
        private IList<IHistoryItem> F_LoadHistory(HistoryRequestParameters requestParameters, RestApi.AmeritradeInstrument instrument)
        {
            if (requestParameters.Aggregation is not HistoryAggregationTime aggregation)
            {
                return new List<IHistoryItem>();
            }

            string tinyPeriod;
            // Bar size maps to a one-letter code, and the multiplier is appended after it in the
            // request. Example: 5-minute bars give "m" + "5" = "m5". Any other base period
            // throws before anything is sent.
            switch (aggregation.Period.BasePeriod)
            {
                case BasePeriod.Minute:
                    tinyPeriod = "m";
                    break;
                case BasePeriod.Day:
                    tinyPeriod = "d";
                    break;
                case BasePeriod.Week:
                    tinyPeriod = "w";
                    break;
                case BasePeriod.Month:
                    tinyPeriod = "n";
                    break;
                default:
                    throw new Exception("未知的cycle");
            }
            // Only the part of the symbol id before the first ':' is parsed. Of the parsed result,
            // only Root is used, sent with a leading "/".
            var symbolAndExpire = SymbolInfo.Parse(requestParameters.SymbolId.Split(':')[0]);
            if (symbolAndExpire == null)
            {
                return new List<IHistoryItem>();
            }

            // The id comes from the same counter that Subscribe uses, so history and subscription
            // requests never share an id. Response starts as an empty list so the handler can
            // append to it and the caller gets a list even if no bars arrive.
            var waiter = new ResponseWaiter<List<IHistoryItem>>(Interlocked.Increment(ref _requestId))
            {  Response = new List<IHistoryItem>() };
            // Account and source come from the first account and the streamer app id in
            // _principal. Both time bounds go out as Unix-millisecond strings.
            _socket.Send(JsonConvert.SerializeObject(new SocketGetChartHistoryFutures()
            {
                service = "CHART_HISTORY_FUTURES",
                command = "GET",
                requestid = (int)waiter.RequestId,
                account = _principal.accounts[0].accountId,
                source = _principal.streamerInfo.appId,
                parameters = new GetChartHistoryFuturesParamers()
                {
                    symbol = "/" + symbolAndExpire.Root,
                    frequency = $"{tinyPeriod}{aggregation.Period.PeriodMultiplier}",
                    START_TIME = new DateTimeOffset(requestParameters.FromTime).ToUnixTimeMilliseconds().ToString(),
                    END_TIME = new DateTimeOffset(requestParameters.ToTime).ToUnixTimeMilliseconds().ToString()
                }
            }));
            // Stored under the request id so CHART_HISTORY_FUTURES__GET can find this waiter when
            // the reply arrives.
            _histories[waiter.RequestId] = waiter;
            // Waits with a five-minute limit and the request's cancellation token, then returns
            // whatever the handler has added to Response.
            waiter.WaitForResponse(TimeSpan.FromMinutes(5), requestParameters.CancellationToken);
            return waiter.Response;
        }
        /// <summary>
        /// Handles the reply to a futures history request. A requestid with no waiter in _histories
        /// is ignored.
        /// </summary>
        private void CHART_HISTORY_FUTURES__GET(JToken jToken)
        {
            int requestId = jToken["requestid"].Value<int>();
            if (_histories.TryGetValue(requestId, out var waiter))
            {
                var response = jToken["content"].Value<JArray>();
                // Each element of the content array becomes a bar. Bars whose TimeRight is
                // DateTime.MinValue are dropped, so rows that yield no time are left out.
                waiter.Response.AddRange(response.Select(c => ToHistoryItemBar((JToken)c)).Where(c => c.TimeRight != DateTime.MinValue));
                // Set only after all bars are added, so the waiting caller sees the complete list.
                waiter.isFinish = true;
            }
        }
        /// <summary>
        /// Maps a base period to the REST frequency type, for example Day to "daily". Any other
        /// period throws before a request is built.
        /// </summary>
        private static string GetFrequencyType(BasePeriod period)
        {
            switch (period)
            {
                case BasePeriod.Minute:
                    return "minute";
                case BasePeriod.Day:
                    return "daily";
                case BasePeriod.Week:
                    return "weekly";
                case BasePeriod.Month:
                    return "monthly";
                default:
                    throw new Exception("未知的cycle");
            }
        }
        /// <summary>
        /// Minute bars ask for a "day" period type; every other base period asks for "year".
        /// </summary>
        private static string GetPeriodType(BasePeriod period)
        {
            if (period == BasePeriod.Minute)
                return "day";
            return "year";
        }
        #endregion
        #region Quotes
        /// <summary>
        /// Ignores symbols not in _symbols. Each subscribe type maps to its own service. The symbol
        /// id is added to that service's set, creating the set on first use, and the full set is
        /// sent again. Because the set is a HashSet, subscribing twice keeps a single key.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_symbols.TryGetValue(parameters.SymbolId, out var symbol))
                return;
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    {
                        string service = GetLevelsService(symbol.assetType);
                        if (!_services.TryGetValue(service, out var symbols))
                        {
                            symbols = new HashSet<string>();
                            _services[service] = symbols;
                        }
                        symbols.Add(parameters.SymbolId);
                        // The two field lists are merged without duplicates and ordered with
                        // SortFields, so every resend lists the fields in the same order.
                        Subscribe(service, symbols, GetLevelsFields(symbol.assetType).Union(GetLastFields(symbol.assetType)).Distinct().OrderBy(SortFields()));
                    }
                    break;
                case SubscribeQuoteType.Last:
                    {
                        string service = GetBooksService(symbol.assetType);
                        if (!_services.TryGetValue(service, out var symbols))
                        {
                            symbols = new HashSet<string>();
                            _services[service] = symbols;
                        }
                        symbols.Add(parameters.SymbolId);
                        Subscribe(service, symbols, ["symbol", "BID_TIME", "ASK_TIME", "BOOK_TIME"]);
                    }
                    break;
                case SubscribeQuoteType.Level2:
                    {
                        string service = GetQuotesService(symbol);
                        if (!_services.TryGetValue(service, out var symbols))
                        {
                            symbols = new HashSet<string>();
                            _services[service] = symbols;
                        }
                        symbols.Add(parameters.SymbolId);
                        Subscribe(service, symbols, ["symbol", "BID_TIME"]);
                    }
                    break;
            }
        }
        /// <summary>
        /// Removes the symbol from its service's set and resends the remaining keys. If the service
        /// has no set yet, nothing is sent. Removing the last symbol sends a SUBS with an empty
        /// keys string.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!_symbols.TryGetValue(parameters.SymbolId, out var symbol))
                return;
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    {
                        string service = GetLevelsService(symbol.assetType);
                        if (_services.TryGetValue(service, out var symbols))
                        {
                            symbols.Remove(parameters.SymbolId);
                            Subscribe(service, symbols, GetLevelsFields(symbol.assetType).Union(GetLastFields(symbol.assetType)).Distinct().OrderBy(SortFields()));
                        }
                    }
                    break;
                case SubscribeQuoteType.Last:
                    {
                        string service = GetBooksService(symbol.assetType);
                        if (_services.TryGetValue(service, out var symbols))
                        {
                            symbols.Remove(parameters.SymbolId);
                            Subscribe(service, symbols, ["symbol", "BID_TIME", "ASK_TIME", "BOOK_TIME"]);
                        }
                    }
                    break;
                case SubscribeQuoteType.Level2:
                    {
                        string service = GetQuotesService(symbol);
                        if (_services.TryGetValue(service, out var symbols))
                        {
                            symbols.Remove(parameters.SymbolId);
                            Subscribe(service, symbols, ["symbol", "BID_TIME"]);
                        }
                    }
                    break;
            }
        }
        /// <summary>
        /// Sends one SUBS command whose keys and fields are joined with ';'. Example: keys
        /// {"AAPL","MSFT"} become "AAPL;MSFT". The request id is drawn from the shared counter but
        /// is not stored.
        /// </summary>
        private void Subscribe(string service, IEnumerable<string> symbols, IEnumerable<string> fields)
        {
            _socket.Send(JsonConvert.SerializeObject(new SocketSubscribeRequest()
            {
                service = service,
                command = "SUBS",
                requestid = Interlocked.Increment(ref _requestId),
                account = _principal.accounts[0].accountId,
                source = _principal.streamerInfo.appId,
                parameters = new SubscribeParamers()
                {
                    keys = string.Join(";", symbols),
                    fields = string.Join(";", fields)
                }
            }));
        }
        /// <summary>
        /// Turns one LEVELONE_QUOTES update into a Quote and, when price fields are present, a
        /// DayBar.
        /// </summary>
        private void LEVELONE_QUOTES__SUBS(JToken jToken)
        {
            try
            {
                // Updates are dropped when the service has no set, when the symbol is missing or
                // empty, or when the symbol is not in the set. This means messages for a symbol
                // after it is unsubscribed go no further.
                if (!_services.TryGetValue("LEVELONE_QUOTES", out var symbols))
                {
                    return;
                }
                string? symbol = jToken["symbol"]?.Value<string>();
                if (string.IsNullOrEmpty(symbol))
                {
                    return;
                }
                if (!symbols.Contains(symbol))
                {
                    return;
                }
                // A field missing from this message falls back to the last Quote pushed for the
                // symbol, else NaN. Example: a message with only BID 10.5, after a quote with ask
                // 10.6, gives bid 10.5 and ask 10.6. Sizes are read as long and widened to double.
                _quotes.TryGetValue(symbol, out var prevQuote);
                double ask = jToken["ASK"]?.Value<double>() ?? prevQuote?.Ask ?? double.NaN;
                double askSize = jToken["ASK_SIZE"]?.Value<long>() ?? prevQuote?.AskSize ?? double.NaN;
                double bid = jToken["BID"]?.Value<double>() ?? prevQuote?.Bid ?? double.NaN;
                double bidSize = jToken["BID_SIZE"]?.Value<long>() ?? prevQuote?.BidSize ?? double.NaN;
                var quote = new Quote(symbol, bid, bidSize, ask, askSize, Core.Instance.TimeUtils.DateTimeUtcNow);
                this.PushMessage(quote);
                // The new quote is saved so the next partial message can fill its gaps from it.
                _quotes[symbol] = quote;

                // Day-bar fields have no fallback: each one missing from this message is NaN.
                var dayBar = new DayBar(symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    Open = jToken["OPEN_PRICE"]?.Value<double>() ?? double.NaN,
                    High = jToken["HIGH_PRICE"]?.Value<double>() ?? double.NaN,
                    Low = jToken["LOW_PRICE"]?.Value<double>() ?? double.NaN,
                    PreviousClose = jToken["CLOSE_PRICE"]?.Value<double>() ?? double.NaN
                };
                // The DayBar is pushed only when at least one of its four prices is present.
                if (!double.IsNaN(dayBar.Open) || !double.IsNaN(dayBar.High) || !double.IsNaN(dayBar.Low) || !double.IsNaN(dayBar.PreviousClose))
                {
                    this.PushMessage(dayBar);
                }
            }
            catch (Exception e)
            {
                // Any exception while reading the message is logged here and does not propagate to
                // the caller.
                Core.Instance.Loggers.Log(e);
            }
        }
        /// <summary>
        /// Same handling as LEVELONE_QUOTES__SUBS, but filtered by the LEVELONE_FUTURES symbol set.
        /// It shares _quotes, so gaps are filled from the last quote for the same symbol string.
        /// </summary>
        private void LEVELONE_FUTURES__SUBS(JToken jToken)
        {
            try
            {
                if (!_services.TryGetValue("LEVELONE_FUTURES", out var symbols))
                {
                    return;
                }
                string? symbol = jToken["symbol"]?.Value<string>();
                if (string.IsNullOrEmpty(symbol))
                {
                    return;
                }
                if (!symbols.Contains(symbol))
                {
                    return;
                }
                _quotes.TryGetValue(symbol, out var prevQuote);
                double ask = jToken["ASK"]?.Value<double>() ?? prevQuote?.Ask ?? double.NaN;
                double askSize = jToken["ASK_SIZE"]?.Value<long>() ?? prevQuote?.AskSize ?? double.NaN;
                double bid = jToken["BID"]?.Value<double>() ?? prevQuote?.Bid ?? double.NaN;
                double bidSize = jToken["BID_SIZE"]?.Value<long>() ?? prevQuote?.BidSize ?? double.NaN;
                var quote = new Quote(symbol, bid, bidSize, ask, askSize, Core.Instance.TimeUtils.DateTimeUtcNow);
                this.PushMessage(quote);
                _quotes[symbol] = quote;

                var dayBar = new DayBar(symbol, Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    Open = jToken["OPEN_PRICE"]?.Value<double>() ?? double.NaN,
                    High = jToken["HIGH_PRICE"]?.Value<double>() ?? double.NaN,
                    Low = jToken["LOW_PRICE"]?.Value<double>() ?? double.NaN,
                    PreviousClose = jToken["CLOSE_PRICE"]?.Value<double>() ?? double.NaN
                };
                if (!double.IsNaN(dayBar.Open) || !double.IsNaN(dayBar.High) || !double.IsNaN(dayBar.Low) || !double.IsNaN(dayBar.PreviousClose))
                {
                    this.PushMessage(dayBar);
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }
        #endregion
    }
}
