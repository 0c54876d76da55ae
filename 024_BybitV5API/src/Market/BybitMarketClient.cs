/*
 * Gives access to Bybit V5 public market data through synchronous REST requests and up to four
 * websocket streams (spot, inverse, linear, options), each enabled by a Use flag in the settings.
 * REST methods build a query with BybitPublicRequestBuilder, send it through one shared
 * HttpClient, block on the result and deserialize it with one shared set of JSON options; the
 * candle and open-interest history methods page backwards until the range is covered. Connect
 * starts each enabled stream manager and attaches one shared set of handlers, which sort incoming
 * messages by type and raise the public events. Subscribe and unsubscribe calls pick a manager by
 * symbol type and only deliver data once Connect has run; Disconnect detaches the handlers and
 * stops the managers.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Http.Json;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using BybitV5API.API;
using BybitV5API.API.JsonConverters;
using BybitV5API.API.Models;
using BybitV5API.API.RequestBuilders;
using BybitV5API.API.Responses;
using BybitV5API.ConnectionManager;
using BybitV5API.ConnectionManager.Adapters;
using BybitV5API.ConnectionManager.WebSocketManager;
using BybitV5API.Utils;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace BybitV5API.Market
{
    /// <summary>
    /// Every field is built in the constructor; all four stream managers exist even when their
    /// segment is off, and each member checks the Use flag before touching a manager, except the
    /// subscription methods, which route through TryGetWebSocket.
    /// </summary>
    public class BybitMarketClient
    {
        /// <summary>
        /// Each ID is joined to the caller's connection name with an underscore to name that
        /// segment's listener; for example, a connection name of "main" gives "main_Spot_market".
        /// </summary>
        private const string SPOT_MARKET_WEBSOCKET_LISTENER_ID = "Spot_market";
        private const string INVERSE_MARKET_WEBSOCKET_LISTENER_ID = "Inverse_market";
        private const string LINEAR_MARKET_WEBSOCKET_LISTENER_ID = "Linear_market";
        private const string OPTIONS_MARKET_WEBSOCKET_LISTENER_ID = "Options_market";

        #region State

        /// <summary>
        /// One client serves every REST call in this class; it carries the optional x-site-id
        /// header added in the constructor and is disposed by Disconnect.
        /// </summary>
        private readonly HttpClient httpClient;
        /// <summary>
        /// Used by SendRestRequest for REST responses and passed to every stream adapter created in
        /// Connect, so a converter or option added here affects both paths.
        /// </summary>
        protected readonly JsonSerializerOptions JsonSerializeOptions;
        /// <summary>
        /// One manager per market segment; only managers whose Use flag is set are connected,
        /// checked for state and disconnected.
        /// </summary>
        private readonly BybitMarketWebSocketManager spotWebSocketManager;
        private readonly BybitMarketWebSocketManager inverseWebSocketManager;
        private readonly BybitMarketWebSocketManager linearWebSocketManager;
        private readonly BybitMarketWebSocketManager optionsWebSocketManager;

        #endregion

        #region Event Register

        public event BybitOnMarketTradeEventHandler OnMarketTrade;
        public event BybitOnMarketQuoteEventHandler OnMarketQuote;
        public event BybitOnOrderBookEventHandler OnOrderBookSnapshot;
        public event BybitOnOrderBookEventHandler OnOrderBookUpdate;
        public event BybitOnMarkPriceEventHandler OnMarkPrice;
        public event BybitOnIndexPriceEventHandler OnIndexPrice;
        public event BybitOnUnderlyingPriceEventHandler OnUnderlyingPrice;
        public event BybitOnTickerEventHandler OnTicker;
        /// <summary>
        /// Carries both ordinary log lines and errors; the bool argument is true for text that came
        /// through a manager's OnError.
        /// </summary>
        public event BybitOnLogEventHandler OnLog;

        #endregion
        
        public IBybitClientSettings Settings { get; }

        /// <summary>
        /// Written by SendRestRequest once the response headers arrive, so it does not include
        /// reading the body; every measured request overwrites it, including each page of a history
        /// request.
        /// </summary>
        public TimeSpan RoundTripTime { get; private set; }

        public virtual bool IsConnected => IsMarketWsConnected;

        /// <summary>
        /// A segment whose flag is off counts as connected, so with no segment enabled this is
        /// true; with UseSpot and UseLinear on, spot connected and linear not, it is false.
        /// </summary>
        protected bool IsMarketWsConnected =>
            (!Settings.UseSpot || spotWebSocketManager.IsConnected)
            && (!Settings.UseInverse || inverseWebSocketManager.IsConnected)
            && (!Settings.UseLinear || linearWebSocketManager.IsConnected)
            && (!Settings.UseOptions || optionsWebSocketManager.IsConnected);

        /// <summary>
        /// Checks the enabled segments in the fixed order spot, inverse, linear, options and
        /// returns the first non-empty message, or null when none has one.
        /// </summary>
        public virtual string LastErrorMessage
        {
            get
            {
                if (Settings.UseSpot && !string.IsNullOrEmpty(spotWebSocketManager.LastErrorMessage))
                    return spotWebSocketManager.LastErrorMessage;

                if (Settings.UseInverse && !string.IsNullOrEmpty(inverseWebSocketManager.LastErrorMessage))
                    return inverseWebSocketManager.LastErrorMessage;

                if (Settings.UseLinear && !string.IsNullOrEmpty(linearWebSocketManager.LastErrorMessage))
                    return linearWebSocketManager.LastErrorMessage;

                if (Settings.UseOptions && !string.IsNullOrEmpty(optionsWebSocketManager.LastErrorMessage))
                    return optionsWebSocketManager.LastErrorMessage;

                return null;
            }
        }

        public virtual TimeSpan Ping
        {
            get
            {
                // Starting at MinValue lets the first enabled segment replace it, so the result is
                // the largest ping among enabled segments and stays MinValue when none is enabled;
                // for example, spot at 30 ms, inverse off and linear at 80 ms gives 80 ms.
                var result = TimeSpan.MinValue;
                
                // Spot is assigned without comparison because it is the first candidate; each
                // later segment replaces the value only when its ping is larger.
                if (Settings.UseSpot)
                    result = spotWebSocketManager.Ping;
                
                if (Settings.UseInverse &&  result < inverseWebSocketManager.Ping)
                    result = inverseWebSocketManager.Ping;

                if (Settings.UseLinear && result < linearWebSocketManager.Ping)
                    result = linearWebSocketManager.Ping;

                if (Settings.UseOptions && result < optionsWebSocketManager.Ping)
                    result = optionsWebSocketManager.Ping;

                return result;
            }
        }




        /// <summary>
        /// Builds state but opens no connection; the settings object is kept and read on every
        /// call, so Use flags and endpoints are taken at the time each method runs.
        /// </summary>
        public BybitMarketClient(IBybitClientSettings settings)
        {
            Settings = settings;
            httpClient = new HttpClient();
            // The header is added only for a non-empty SiteId and then goes out on every REST
            // request made through this client.
            if (!string.IsNullOrEmpty(settings.SiteId))
                httpClient.DefaultRequestHeaders.Add("x-site-id", settings.SiteId);

            spotWebSocketManager = new BybitMarketWebSocketManager();
            inverseWebSocketManager = new BybitMarketWebSocketManager();
            linearWebSocketManager = new BybitMarketWebSocketManager();
            optionsWebSocketManager = new BybitMarketWebSocketManager();

            // IncludeFields lets public fields of the models take part in deserialization,
            // AllowReadingFromString accepts numbers sent as JSON strings, and the named-literal
            // flag accepts "NaN", "Infinity" and "-Infinity" for floating-point members.
            JsonSerializeOptions = new()
            {
                IncludeFields = true,
                NumberHandling = JsonNumberHandling.AllowReadingFromString |
                                 JsonNumberHandling.AllowNamedFloatingPointLiterals,
            };
            // The converters are registered once and apply to every Deserialize call and every
            // stream adapter that uses these options.
            JsonSerializeOptions.Converters.Add(new BybitNullableDoubleJsonConverter());
            JsonSerializeOptions.Converters.Add(new BybitNullableLongJsonConverter());
            JsonSerializeOptions.Converters.Add(new BybitCandlesJsonConverter());
            JsonSerializeOptions.Converters.Add(new BybitPlaceOrderRequestJsonConverter());
            JsonSerializeOptions.Converters.Add(new BybitModifyOrderRequestJsonConverter());
            JsonSerializeOptions.Converters.Add(new BybitCancelOrderRequestJsonConverter());
        }

        /// <summary>
        /// Connect to Bybit websocket api
        /// </summary>
        /// <param name="token">Cancellation token</param>
        /// <param name="connectionName">A connection identifier that will be used in the name of the connection lines inside the manager.</param>
        /// <param name="error">Error message if connection occurred</param>
        /// <returns>True - client successfully connected to Bybit websocket API. False - otherwise. See <see cref="LastErrorMessage"/> for more details</returns>
        public virtual bool Connect(CancellationToken token, string connectionName, out string error)
        {
            // Stays null when the method returns early on cancellation; it is only filled at the
            // end from LastErrorMessage.
            error = null;
            if (Settings.UseSpot)
            {
                // Each enabled segment gets a listener named from connectionName plus its ID, its
                // own endpoint from settings, its own limits, a 20-second ping period,
                // reconnection always allowed, and an adapter factory sharing the JSON options.
                spotWebSocketManager.Connect(
                    new BybitStreamListener(connectionName + $"_{SPOT_MARKET_WEBSOCKET_LISTENER_ID}", Settings.SpotWss),
                    new StreamConnectionManagerConfig()
                    {
                        Endpoint = Settings.SpotWss,
                        Limits = new StreamConnectionManagerLimits(50, 50, 10),
                        PingPeriod = TimeSpan.FromSeconds(20),
                        IsReconnectionAllowedPredicate = _ => true,
                        StreamAdapterFactory = _ => new BybitMarketStreamConnectionAdapter(JsonSerializeOptions)
                    });
                // The handlers are attached after the manager's Connect call; the same three
                // handlers serve all segments, and the sender argument tells them which manager a
                // message came from.
                spotWebSocketManager.OnMessageReceived += WebSocketManager_OnMessageReceived;
                spotWebSocketManager.OnError += WebSocketManager_OnError;
                spotWebSocketManager.OnLog += WebSocketManager_OnLog;
                
                // Cancellation is checked only between segments; returning false here leaves the
                // segments already started running with handlers attached, and Disconnect is what
                // stops them.
                if(token.IsCancellationRequested)
                    return false;
            }

            if (Settings.UseInverse)
            {
                inverseWebSocketManager.Connect(
                    new BybitStreamListener(connectionName + $"_{INVERSE_MARKET_WEBSOCKET_LISTENER_ID}", Settings.InverseWss),
                    new StreamConnectionManagerConfig()
                    {
                        Endpoint = Settings.InverseWss,
                        Limits = new StreamConnectionManagerLimits(50, 100, 100),
                        PingPeriod = TimeSpan.FromSeconds(20),
                        IsReconnectionAllowedPredicate = _ => true,
                        StreamAdapterFactory = _ => new BybitMarketStreamConnectionAdapter(JsonSerializeOptions)
                    });
                inverseWebSocketManager.OnMessageReceived += WebSocketManager_OnMessageReceived;
                inverseWebSocketManager.OnError += WebSocketManager_OnError;
                inverseWebSocketManager.OnLog += WebSocketManager_OnLog;
                
                if(token.IsCancellationRequested)
                    return false;
            }

            if (Settings.UseLinear)
            {
                linearWebSocketManager.Connect(
                    new BybitStreamListener(connectionName + $"_{LINEAR_MARKET_WEBSOCKET_LISTENER_ID}",
                        Settings.PerpetualWss),
                    new StreamConnectionManagerConfig()
                    {
                        Endpoint = Settings.PerpetualWss,
                        Limits = new StreamConnectionManagerLimits(50, 100, 100),
                        PingPeriod = TimeSpan.FromSeconds(20),
                        IsReconnectionAllowedPredicate = _ => true,
                        StreamAdapterFactory = _ => new BybitMarketStreamConnectionAdapter(JsonSerializeOptions)
                    });
                linearWebSocketManager.OnMessageReceived += WebSocketManager_OnMessageReceived;
                linearWebSocketManager.OnError += WebSocketManager_OnError;
                linearWebSocketManager.OnLog += WebSocketManager_OnLog;
                
                if(token.IsCancellationRequested)
                    return false;
            }

            if (Settings.UseOptions)
            {
                // The options adapter is the only one built with the extra false argument; the
                // other segments use the adapter's single-argument form.
                optionsWebSocketManager.Connect(new BybitStreamListener(connectionName + $"_{OPTIONS_MARKET_WEBSOCKET_LISTENER_ID}", Settings.OptionsWss),
                    new StreamConnectionManagerConfig()
                    {
                        Endpoint = Settings.OptionsWss,
                        Limits = new StreamConnectionManagerLimits(50, 1000, 2000),
                        PingPeriod = TimeSpan.FromSeconds(20),
                        IsReconnectionAllowedPredicate = _ => true,
                        StreamAdapterFactory = _ => new BybitMarketStreamConnectionAdapter(JsonSerializeOptions, false)
                    });
                optionsWebSocketManager.OnMessageReceived += WebSocketManager_OnMessageReceived;
                optionsWebSocketManager.OnError += WebSocketManager_OnError;
                optionsWebSocketManager.OnLog += WebSocketManager_OnLog;
                
                if(token.IsCancellationRequested)
                    return false;
            }

            // Reports the first enabled segment, in spot, inverse, linear, options order, that has
            // a message.
            error = LastErrorMessage;
            // Reflects the combined state right after the Connect calls return; IsConnected gives
            // the same check later.
            return IsMarketWsConnected;
        }

        /// <summary>
        /// Disconnect client from Bybit websocket API
        /// </summary>
        public virtual void Disconnect()
        {
            // The shared client is disposed here, so REST calls made after Disconnect fail, and
            // SendRestRequest turns the resulting exception into the error message they return.
            httpClient?.Dispose();
            
            // Only enabled segments are touched, matching the segments Connect started.
            if (Settings.UseSpot && spotWebSocketManager != null)
            {
                // The handlers are removed before the manager stops, so messages that arrive
                // during teardown no longer reach this client's events.
                spotWebSocketManager.OnMessageReceived -= WebSocketManager_OnMessageReceived;
                spotWebSocketManager.OnError -= WebSocketManager_OnError;
                spotWebSocketManager.OnLog -= WebSocketManager_OnLog;
                spotWebSocketManager.Disconnect();
            }

            if (Settings.UseInverse && inverseWebSocketManager != null)
            {
                inverseWebSocketManager.OnMessageReceived -= WebSocketManager_OnMessageReceived;
                inverseWebSocketManager.OnError -= WebSocketManager_OnError;
                inverseWebSocketManager.OnLog -= WebSocketManager_OnLog;
                inverseWebSocketManager.Disconnect();
            }

            if (Settings.UseLinear && linearWebSocketManager != null)
            {
                linearWebSocketManager.OnMessageReceived -= WebSocketManager_OnMessageReceived;
                linearWebSocketManager.OnError -= WebSocketManager_OnError;
                linearWebSocketManager.OnLog -= WebSocketManager_OnLog;
                linearWebSocketManager.Disconnect();
            }

            if (Settings.UseOptions && optionsWebSocketManager != null)
            {
                optionsWebSocketManager.OnMessageReceived -= WebSocketManager_OnMessageReceived;
                optionsWebSocketManager.OnError -= WebSocketManager_OnError;
                optionsWebSocketManager.OnLog -= WebSocketManager_OnLog;
                optionsWebSocketManager.Disconnect();
            }
        }

        #region Meta

        /// <summary>
        /// A single instruments-info request for the spot category, limited to Trading status and
        /// 1000 entries; on failure it returns an empty array and the formatted error.
        /// </summary>
        public BybitSpotSymbol[] GetSpotSymbols(CancellationToken token, out string error) 
        {
            var response = GetSymbols<BybitRestListPaginationResponse<BybitSpotSymbol>>(BybitCategory.Spot, null, token);
            error = response.FormattedError;
            return response.Result?.List ?? Array.Empty<BybitSpotSymbol>();
        }

        /// <summary>
        /// Linear and inverse symbols share the BybitFutureSymbol model and differ only in the
        /// category sent.
        /// </summary>
        public BybitFutureSymbol[] GetLinearSymbols(CancellationToken token, out string error) 
        {
            var response = GetSymbols<BybitRestListPaginationResponse<BybitFutureSymbol>>(BybitCategory.Linear, null, token);
            error = response.FormattedError;
            return response.Result?.List ?? Array.Empty<BybitFutureSymbol>();
        }

        public BybitFutureSymbol[] GetInverseSymbols(CancellationToken token, out string error) 
        {
            var response = GetSymbols<BybitRestListPaginationResponse<BybitFutureSymbol>>(BybitCategory.Inverse, null, token);
            error = response.FormattedError;
            return response.Result?.List ?? Array.Empty<BybitFutureSymbol>();
        }

        /// <summary>
        /// Returns the list of option strikes that are currently available.
        /// Doesn't return any that expired in the past.
        /// </summary>
        /// <param name="baseCoin">Symbol base</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="error">Error message if request was failed. Otherwise null</param>
        /// <returns>List of currently available option strikes converted to <see cref="BybitOptionSymbol"/></returns>
        public BybitOptionSymbol[] GetStrikes(string baseCoin, CancellationToken token, out string error) 
        {
            // baseCoin narrows the option list; GetSymbols leaves the filter out when it is null
            // or empty.
            var response = GetSymbols<BybitRestListPaginationResponse<BybitOptionSymbol>>(BybitCategory.Option, baseCoin, token);
            error = response.FormattedError;
            return response.Result?.List ?? Array.Empty<BybitOptionSymbol>();
        }
        #endregion

        #region Market data
        /// <summary>
        /// Returns recent trades history for specific passed symbol
        /// </summary>
        /// <param name="symbol">Symbol to receive a trades history</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="error">Error message if request was failed. Otherwise null</param>
        /// <returns>List of recent symbol trades</returns>
        public BybitMarketTrade[] GetTradesHistory(BybitSymbol symbol, CancellationToken token, out string error)
        {
            // A single request for up to 1000 recent trades, with no paging.
            using var builder = new BybitPublicRequestBuilder(new StringBuilder(Settings.Rest).Append("/v5/market/recent-trade").ToString())
                .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                .AddOrUpdateParameter("limit", (long)1000);
            var response = SendRestGetPublicRequest<BybitRestListResult<BybitMarketTrade>>(builder, token);
            error = response.FormattedError;
            // The empty collection expression stands in when Result or its List is null, so
            // callers never get null.
            return response.Result?.List ?? [];
        }

        /// <summary>
        /// Returns the last historic candles (OHLCV) of a specific period for a specific symbol
        /// </summary>
        /// <param name="symbol">Symbol to receive historic candles</param>
        /// <param name="fromTime">Period date start</param>
        /// <param name="toTime">Period date end</param>
        /// <param name="period">Timeframe to probe candles</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="error">Error message if request was failed. Otherwise null</param>
        /// <returns>List of historic candles</returns>
        public BybitCandle[] GetLastHistoryCandles(BybitSymbol symbol, DateTime fromTime, DateTime toTime, BybitCandlePeriod period, CancellationToken token, out string error)
        {
            // Index symbols read the index-price series; every other symbol type reads last-traded
            // candles.
            var historyType = symbol.Type == BybitSymbolType.Index
                ? BybitCandleHistoryType.Index
                : BybitCandleHistoryType.Last;
            return GetHistoryCandles(symbol, fromTime, toTime, period, historyType, token, out error);
        }

        /// <summary>
        /// Returns the last mark price historic candles (OHLC) of a specific period for a specific symbol
        /// </summary>
        /// <param name="symbol">Symbol to receive mark price historic candles</param>
        /// <param name="fromTime">Period date start</param>
        /// <param name="toTime">Period date end</param>
        /// <param name="period">Timeframe to probe mark price candles</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="error">Error message if request was failed. Otherwise null</param>
        /// <returns>List of mark price candles</returns>
        public BybitCandle[] GetMarkPriceCandles(BybitSymbol symbol, DateTime fromTime, DateTime toTime, BybitCandlePeriod period, CancellationToken token, out string error)
        {
            // error is cleared first so the early return for index symbols reports no error.
            error = null;
            
            // Index symbols get an empty array without any request being sent.
            if(symbol.Type == BybitSymbolType.Index)
                return Array.Empty<BybitCandle>();
            
            return GetHistoryCandles(symbol, fromTime, toTime, period, BybitCandleHistoryType.Mark, token, out error);
        }

        /// <summary>
        /// Returns tickers for requested market category
        /// </summary>
        /// <param name="category">Category of market segment</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="error">Error message if request was failed. Otherwise null</param>
        /// <returns>Ticker list of market category</returns>
        public BybitTickerLite[] GetTickers(BybitCategory category, CancellationToken token, out string error)
        {
            // No symbol parameter is sent, so the response covers every ticker in the category.
            using var builder = new BybitPublicRequestBuilder(new StringBuilder(Settings.Rest).Append("/v5/market/tickers").ToString())
                .AddOrUpdateParameter("category", category.GetEnumMember());
            var response = SendRestGetPublicRequest<BybitRestListResult<BybitTickerLite>>(builder, token);
            error = response.FormattedError;
            return response.Result?.List ?? [];
        }

        /// <summary>
        /// Pages backwards through the range: each full page moves the end to just before the
        /// page's last candle and requests again, until a page comes back shorter than the limit,
        /// is empty, the start is no longer before the end, or the token is cancelled.
        /// </summary>
        private BybitCandle[] GetHistoryCandles(BybitSymbol symbol, DateTime fromTime, DateTime toTime,
            BybitCandlePeriod period, BybitCandleHistoryType historyType, CancellationToken token, out string error)
        {
            error = null;
            // The URL is built once for all pages; the switch picks the endpoint suffix, and an
            // unknown history type returns an empty array with the error set before any request is
            // sent.
            var urlBuilder = new StringBuilder(Settings.Rest).Append("/v5/market");
            switch (historyType)
            {
                case BybitCandleHistoryType.Last:
                    urlBuilder.Append("/kline");
                    break;
                case BybitCandleHistoryType.Mark:
                    urlBuilder.Append("/mark-price-kline");
                    break;
                case BybitCandleHistoryType.Index:
                    urlBuilder.Append("/index-price-kline");
                    break;
                case BybitCandleHistoryType.PremiumIndex:
                    urlBuilder.Append("/premium-index-price-kline");
                    break;
                default:
                    error = $"Unsupported history type - {historyType}";
                    return Array.Empty<BybitCandle>();
            }

            // currentStart never changes; only currentEnd moves back, and the loop also stops once
            // it is no longer after currentStart.
            List<BybitCandle> historyCandles = [];
            var currentStart = fromTime;
            var currentEnd = toTime;
            var maxLimit = 1000;
            var needRepeat = true;
            while (needRepeat && currentStart < currentEnd && !token.IsCancellationRequested)
            {
                using var builder = new BybitPublicRequestBuilder(urlBuilder.ToString())
                    .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                    .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                    .AddOrUpdateParameter("interval", period.GetEnumMember())
                    .AddOrUpdateParameter("start", currentStart.FromUtcDateTimeToUnixMilliseconds())
                    .AddOrUpdateParameter("end", currentEnd.FromUtcDateTimeToUnixMilliseconds())
                    .AddOrUpdateParameter("limit", (long)maxLimit);
                var response = SendRestGetPublicRequest<BybitRestCandleResponse>(builder, token);
                // Overwritten on every page, so after the loop it holds the last page's error
                // while candles from earlier pages are still returned.
                error = response.FormattedError;
                
                if (response.Result?.List != null && response.Result.List.Length > 0)
                {
                    historyCandles.AddRange(response.Result.List);
                    // Only a full page repeats; for example, with a limit of 1000 and 2500 candles
                    // in range, pages of 1000, 1000 and 500 arrive, the third page ends the loop,
                    // and 2500 candles are returned.
                    needRepeat = response.Result.List.Length == maxLimit;
                    if (needRepeat)
                        currentEnd = response.Result.List[^1].Time.AddMilliseconds(-1);
                }
                else
                {
                    needRepeat = false;
                }
            }

            return historyCandles.ToArray();
        }
        
        /// <summary>
        /// Pages backwards through the range in the same way as GetHistoryCandles, against the
        /// open-interest endpoint, using startTime, endTime and intervalTime instead of start, end
        /// and interval, with a page size of 200.
        /// </summary>
        public BybitOpenInterest[] GetOpenInterest(BybitSymbol symbol, DateTime fromTime, DateTime toTime, BybitOpenInterestPeriod period, CancellationToken token, out string error)
        {
            error = null;
            List<BybitOpenInterest> historyOpenInterest = [];
            var urlBuilder = new StringBuilder(Settings.Rest).Append("/v5/market/open-interest");
            var currentStart = fromTime;
            var currentEnd = toTime;
            // A full page of 200 triggers another request ending just before the last item's time.
            var maxLimit = 200;
            var needRepeat = true;
            while (needRepeat && currentStart < currentEnd && !token.IsCancellationRequested)
            {
                using var builder = new BybitPublicRequestBuilder(urlBuilder.ToString())
                    .AddOrUpdateParameter("category", symbol.Category.GetEnumMember())
                    .AddOrUpdateParameter("symbol", symbol.BybitSymbolId)
                    .AddOrUpdateParameter("intervalTime", period.GetEnumMember())
                    .AddOrUpdateParameter("startTime", currentStart.FromUtcDateTimeToUnixMilliseconds())
                    .AddOrUpdateParameter("endTime", currentEnd.FromUtcDateTimeToUnixMilliseconds())
                    .AddOrUpdateParameter("limit", (long)maxLimit);
                var response = SendRestGetPublicRequest<BybitRestListPaginationResponse<BybitOpenInterest>>(builder, token);
                // Holds the error of the latest page only; items gathered from earlier pages are
                // still returned.
                error = response.FormattedError;
                
                if (response.Result?.List != null && response.Result.List.Length > 0)
                {
                    historyOpenInterest.AddRange(response.Result.List);
                    needRepeat = response.Result.List.Length == maxLimit;
                    if (needRepeat)
                        currentEnd = response.Result.List[^1].Time.AddMilliseconds(-1);
                }
                else
                {
                    needRepeat = false;
                }
            }

            return historyOpenInterest.ToArray();
        }
        #endregion

        /// <summary>
        /// Shared instruments-info request; TResult selects the list model, and the limit of 1000
        /// and status Trading are always sent.
        /// </summary>
        private BybitRestResponseWithResult<TResult> GetSymbols<TResult>(BybitCategory category, string baseCoin, CancellationToken token)
        {
            using var builder = new BybitPublicRequestBuilder(new StringBuilder().Append(Settings.Rest).Append("/v5/market/instruments-info").ToString())
                .AddOrUpdateParameter("category", category.GetEnumMember())
                .AddOrUpdateParameter("limit", (long)1000)
                .AddOrUpdateParameter("status", "Trading");
            // An empty baseCoin is never sent as a parameter, so the request then covers the whole
            // category.
            if(!string.IsNullOrEmpty(baseCoin))
                builder.AddOrUpdateParameter("baseCoin", baseCoin);
            return SendRestGetPublicRequest<TResult>(builder, token);
        }
        

        #region Subscription control

        /// <summary>
        /// Subscribe to quote data for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to subscribe quote data</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeQuote(BybitSymbol symbol, CancellationToken token)
        {
            // A symbol type that TryGetWebSocket cannot map makes the call return silently, with
            // no subscription and no error.
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Subscribe(symbol, BybitSubscriptionType.Quote);
        }

        /// <summary>
        /// Subscribe to last data (last price) for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to subscribe last data</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeLast(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Subscribe(symbol, BybitSubscriptionType.Last);
        }

        /// <summary>
        /// Subscribe to order book (level 2) for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to subscribe order book data</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeLevel2(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Subscribe(symbol, BybitSubscriptionType.OrderBook);
        }

        /// <summary>
        /// Subscribe to mark price data for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to subscribe mark price data</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeMark(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Subscribe(symbol, BybitSubscriptionType.MarkPrice);
        }

        /// <summary>
        /// Subscribe to index price data by passed index symbol
        /// </summary>
        /// <param name="indexSymbol">The underlying index symbol</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeIndexPrice(BybitIndexSymbol indexSymbol, CancellationToken token)
        {
            // The manager is chosen from the index's underlier, while Subscribe receives the index
            // symbol itself.
            if (!TryGetWebSocket(indexSymbol.Underlier, out var webSocket))
                return;
            webSocket.Subscribe(indexSymbol, BybitSubscriptionType.IndexPrice);
        }
        
        /// <summary>
        /// Subscribe to underlying index price data by passed the option symbol
        /// </summary>
        /// <param name="option">The option symbol to receive unnderying price</param>
        /// <param name="token">Cancellation token</param>
        public void SubscribeOptionUnderlierPrice(BybitOptionSymbol option, CancellationToken token)
        {
            // Options always route to the options manager, so the underlying price is requested on
            // the options stream.
            if (!TryGetWebSocket(option, out var webSocket))
                return;
            webSocket.Subscribe(option, BybitSubscriptionType.OptionUnderlyingPrice);
        }

        /// <summary>
        /// Unsubscribe from quote data for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to unsubscribe quote data</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeQuote(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Unsubscribe(symbol, BybitSubscriptionType.Quote);
        }

        /// <summary>
        /// Unsubscribe last data for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to unsubscribe last data</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeLast(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Unsubscribe(symbol, BybitSubscriptionType.Last);
        }

        /// <summary>
        /// Unsubscribe from order book (level 2) for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to unsubscribe order book data</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeLevel2(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Unsubscribe(symbol, BybitSubscriptionType.OrderBook);
        }

        /// <summary>
        /// Unsubscribe from mark price data for passed symbol via websocket api
        /// </summary>
        /// <param name="symbol">Symbol to unsubscribe mark price data</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeMark(BybitSymbol symbol, CancellationToken token)
        {
            if (!TryGetWebSocket(symbol, out var webSocket))
                return;
            webSocket.Unsubscribe(symbol, BybitSubscriptionType.MarkPrice);
        }

        /// <summary>
        /// Unsubscribe from index price subscription for passed index symbol via websocket API
        /// </summary>
        /// <param name="indexSymbol">The underlying index symbol</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeIndexPrice(BybitIndexSymbol indexSymbol, CancellationToken token)
        {
            // Uses the same underlier-based routing as SubscribeIndexPrice, so the unsubscribe
            // reaches the manager that holds the subscription.
            if (!TryGetWebSocket(indexSymbol.Underlier, out var webSocket))
                return;
            webSocket.Unsubscribe(indexSymbol, BybitSubscriptionType.IndexPrice);
        }

        /// <summary>
        /// Unsubscribe from underlying index price data for passed the option symbol
        /// </summary>
        /// <param name="option">The option symbol to receive unnderying price</param>
        /// <param name="token">Cancellation token</param>
        public void UnsubscribeOptionUnderlierPrice(BybitOptionSymbol option, CancellationToken token)
        {
            if (!TryGetWebSocket(option, out var webSocket))
                return;
            webSocket.Unsubscribe(option, BybitSubscriptionType.OptionUnderlyingPrice);
        }

        #endregion

        #region Websocket processing

        /// <summary>
        /// Dispatches on the runtime type of the deserialized message, and any other type is
        /// ignored; subscriber holds the per-symbol state the manager keeps, and sender is the
        /// manager the message came from.
        /// </summary>
        private void WebSocketManager_OnMessageReceived(BybitMarketWebSocketManager sender, BybitSubscriber subscriber,
            StreamMetadata meta, object message)
        {
            if (message is BybitWebSocketMarketDataResponse<BybitRealtimeMarketTrade[]> realtimeTrade) //Trade
            {
                // Nothing happens when Data is null or no handler is attached; otherwise each
                // trade in the message raises the event separately, in array order.
                if (realtimeTrade.Data == null || OnMarketTrade == null)
                    return;
                
                foreach (var trade in realtimeTrade.Data)
                    OnMarketTrade(subscriber.Symbol, trade);
            }
            else if (message is BybitWebSocketMarketDataResponse<BybitMarketOrderBook> orderBooks)
            {
                if (orderBooks.Data == null)
                    return;
                // Only the topic exactly "orderbook.1" is treated as a quote, and TryUpdateQuote
                // returning false suppresses the event; every other order book topic is passed on
                // as is, as a snapshot or an update according to IsSnapshot.
                if (meta.Topic == "orderbook.1") //Quote
                {
                    if (!subscriber.TryUpdateQuote(orderBooks.Data, out var dayBarUpdate))
                        return;
                    OnMarketQuote?.Invoke(subscriber.Symbol, dayBarUpdate);
                }
                else if (orderBooks.IsSnapshot) //Order book snapshot
                    OnOrderBookSnapshot?.Invoke(subscriber.Symbol, orderBooks.Data);
                else //Order book update
                    OnOrderBookUpdate?.Invoke(subscriber.Symbol, orderBooks.Data);
            }
            else if (message is BybitWebSocketMarketDataResponse<BybitRealtimeTicker> ticker)
            {
                if (ticker.Data == null)
                    return;

                // One ticker message can feed several subscriptions of the same subscriber; each
                // block below is checked on its own, so one message can raise several events.
                if (subscriber.ContainsSubscription(BybitSubscriptionType.Daybar))
                {
                    // Read before the update, so the third event argument is true only for the
                    // message that first fills the subscriber's ticker.
                    var snapshotShowed = !subscriber.IsTickerPopulated;
                    if (subscriber.TryUpdateTicker(ticker.Data))
                        OnTicker?.Invoke(subscriber.Symbol, subscriber.Ticker, snapshotShowed);
                }

                if (subscriber.ContainsSubscription(BybitSubscriptionType.MarkPrice))
                {
                    if (subscriber.TryUpdateMarkPrice(ticker.Data, out var markPrice))
                        OnMarkPrice?.Invoke(subscriber.Symbol, markPrice);
                }
                
                // Needs the manager to map this subscriber's symbol to an index; a snapshot
                // refreshes the ticker first, and the event passes the index symbol together with
                // subscriber.Ticker.
                if (subscriber.ContainsSubscription(BybitSubscriptionType.IndexPrice)
                    && sender.TryGetIndexByUnderlier(subscriber.Symbol, out var indexSymbol))
                {
                    if (ticker.IsSnapshot)
                        subscriber.TryUpdateTicker(ticker.Data);
                    if (subscriber.TryUpdateIndexPrice(ticker.Data, out var indexPrice))
                        OnIndexPrice?.Invoke(indexSymbol, subscriber.Ticker);
                }
                
                // For option symbols, quotes and the underlying price are taken from ticker
                // messages rather than from order book messages.
                if (subscriber.Symbol.Type == BybitSymbolType.Option)
                {
                    if (subscriber.ContainsSubscription(BybitSubscriptionType.Quote) && subscriber.TryUpdateQuote(ticker.Data, out var quote))
                        OnMarketQuote?.Invoke(subscriber.Symbol, quote);
                    
                    // The event fires only when the subscription exists, the underlying price
                    // updated and the manager maps the option to its underlier, which becomes the
                    // event's symbol.
                    if (subscriber.ContainsSubscription(BybitSubscriptionType.OptionUnderlyingPrice) && subscriber.TryUpdateUnderlyingPrice(ticker.Data, out var underlyingPrice) && sender.TryGetUnderlierByOption(subscriber.Symbol, out var underlier))
                        OnUnderlyingPrice?.Invoke(underlier, underlyingPrice);
                }
            }
        }

        protected void WebSocketManager_OnLog(string message)
        {
            // The false flag marks an ordinary log line, as opposed to WebSocketManager_OnError
            // below, which passes true.
            OnLog?.Invoke(message, false);
        }

        protected void WebSocketManager_OnError(string message)
        {
            OnLog?.Invoke(message, true);
        }
        #endregion
        
        #region Base requests

        /// <summary>
        /// Blocks on GetAsync through Result; ResponseHeadersRead lets the call return once headers
        /// arrive, so the measured round trip ends before the body is read, and the response
        /// headers are discarded.
        /// </summary>
        protected BybitRestResponseWithResult<TResult> SendRestGetPublicRequest<TResult>(BybitPublicRequestBuilder builder, CancellationToken token) =>
            SendRestRequest<BybitRestResponseWithResult<TResult>>(() => httpClient.GetAsync(builder.UrlAndQuery, HttpCompletionOption.ResponseHeadersRead, token)?.Result, token, out _, true);
        
        /// <summary>
        /// Send request to public or private API endpoints. Return result in json format
        /// </summary>
        /// <param name="getHttpResponseHandler">Get http response</param>
        /// <param name="token">Cancellation token</param>
        /// <param name="headers">Response headers</param>
        /// <param name="calculateRtt">True - need to calculate request exchange round trip time. False if not (use this option for requests with small delay, for example instrument, order history)</param>
        /// <returns>Response in json</returns>
        protected TResponse SendRestRequest<TResponse>(Func<HttpResponseMessage> getHttpResponseHandler, CancellationToken token, out BybitResponseHeaders headers, bool calculateRtt = true) where TResponse : BybitRestResponse, new()
        {
            // Failures come back as a TResponse with Message set instead of an exception; the
            // new() constraint is what lets the method build those error responses.
            headers = null;
            try
            {
                // The stopwatch wraps only the handler call, that is, sending the request and
                // receiving the headers.
                var sw = calculateRtt ? Stopwatch.StartNew() : null;
                var response = getHttpResponseHandler?.Invoke();
                headers = response.GetHeaders();
                
                if (sw != null)
                {
                    sw.Stop();
                    RoundTripTime = sw.Elapsed;
                }
                
                // A 403 is answered with a fixed message, and its body is not read or parsed.
                if (response.StatusCode == HttpStatusCode.Forbidden)
                {
                    return new TResponse
                    {
                        Message =
                            "The server returned a 403 error and refused to process the request. Possible reasons include: access restrictions on the server side; region or IP address blocking; temporary load limitations. We recommend trying again later"
                    };
                }

                // The body is read synchronously and parsed with the shared options, so the custom
                // converters apply to every REST result.
                using var stream = response.Content.ReadAsStreamAsync(token).Result;
                return JsonSerializer.Deserialize<TResponse>(stream, JsonSerializeOptions);
            }
            catch (Exception ex)
            {
                // On cancellation an empty response with no message is returned, so callers see no
                // error text; any other exception yields the full recursive message and an empty
                // OriginRequest.
                if (token.IsCancellationRequested)
                    return new();
                return new TResponse
                {
                    Message = ex.GetFullMessageRecursive(),
                    OriginRequest = string.Empty,
                };
            }
        }

        #endregion

        /// <summary>
        /// Maps a symbol to the manager for its segment without checking the Use flags, so it can
        /// return a manager that Connect never started.
        /// </summary>
        private bool TryGetWebSocket(BybitSymbol symbol, out BybitMarketWebSocketManager webSocket)
        {
            switch (symbol.Type)
            {
                // Index symbols use the linear manager.
                case BybitSymbolType.Index:
                    webSocket = linearWebSocketManager;
                    break;
                case BybitSymbolType.Perpetual:
                case BybitSymbolType.Futures:
                {
                    // Future symbols with a LinearFutures or LinearPerpetual contract go to the
                    // linear manager; any other contract type, and any perpetual or futures symbol
                    // that is not a BybitFutureSymbol, goes to the inverse manager.
                    webSocket = symbol is BybitFutureSymbol futureSymbol
                        ? futureSymbol.ContractType switch
                        {
                            BybitContractType.LinearFutures => linearWebSocketManager,
                            BybitContractType.LinearPerpetual => linearWebSocketManager,
                            _ => inverseWebSocketManager,
                        }
                        : inverseWebSocketManager;
                    break;
                }
                case BybitSymbolType.Option:
                    webSocket = optionsWebSocketManager;
                    break;
                case BybitSymbolType.Spot:
                    webSocket = spotWebSocketManager;
                    break;
                default:
                    // Any other symbol type gives null, so the method returns false and the caller
                    // does nothing.
                    webSocket = null;
                    break;
            }

            return webSocket != null;
        }
    }
}
