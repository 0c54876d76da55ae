using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using WooXVendor.API;
using WooXVendor.Models;
using WooXVendor.Models.Private;

namespace WooXVendor
{
    /// <summary>
    /// The trading side of the exchange access (WooXTradingVendor's calls): the account's REST requests, signed with the
    /// connection's key and secret (HMAC-SHA256 of the query or body, '|' and the timestamp, sent as headers), and the
    /// private stream (TradingWs, on the part's WooXWebSocketClient): authenticated the same way, subscribed to the account's topics, whose messages go to
    /// the subscribed handlers.
    /// </summary>
    internal partial class WooXApiClient : IWooXTickersProvider
    {
        internal const string ApiKeyHeader = "x-api-key";
        internal const string SignatureHeader = "x-api-signature";
        internal const string TimestampHeader = "x-api-timestamp";
        internal static readonly string[] PrivateTopics = { "executionreport", "algoexecutionreportv2", "position", "balance", "accountinfo" };
        private const int PageSize = 500;

        private readonly HttpClient privateHttp = new();
        private readonly JsonSerializerSettings jsonSettings = new() { NullValueHandling = NullValueHandling.Ignore, ContractResolver = new Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver() };
        // Answers are read by the models' own keys (the algo order binds its raw times' keys and shows them as times).
        private readonly JsonSerializerSettings readSettings = new() { NullValueHandling = NullValueHandling.Ignore };
        private WooXPrivateStream privateSocket;
        private WooXExecutionReportHandler executionReport;
        private WooXAlgoOrderHandler algoOrder;
        private WooXPositionHandler position;
        private WooXBalanceUpdateHandler balanceUpdate;
        private WooXAccountInfoHandler accountInfo;

        // ---- account ----

        internal WooXAccount GetAccountInfo(CancellationToken token, out string error)
            => this.Send<WooXRestResponse<WooXAccount>>(HttpMethod.Get, StringTable.AccountInfoPath(), null, token, out error)?.Result;

        /// <summary>The exchange's tokens (the public assets list).</summary>
        internal WooXTokenInfo[] GetTokens(CancellationToken token, out string error)
            => this.Connector.GetAssets(token, out error)
                .Select(a => new WooXTokenInfo { Token = a.Token, BalanceToken = a.BalanceToken, FullName = a.FullName, Decimals = a.Decimals }).ToArray();

        internal WooXBalance[] GetBalances(CancellationToken token, out string error)
        {
            var balances = this.Send<WooXRestResponse<WooXBalances>>(HttpMethod.Get, StringTable.BalancesPath(), null, token, out error)?.Result?.Balances;
            if (balances == null)
                return Array.Empty<WooXBalance>();
            foreach (var pair in balances)
            {
                pair.Value.Token = pair.Key;
                pair.Value.AvailableBalance = pair.Value.Holding.HasValue ? pair.Value.Holding - (pair.Value.Frozen ?? 0) : null;
            }
            return balances.Values.ToArray();
        }

        internal WooXPosition[] GetPositions(CancellationToken token, out string error)
            => this.Send<WooXRestResponse<WooXPosition[]>>(HttpMethod.Get, StringTable.PositionsPath(), null, token, out error)?.Result ?? Array.Empty<WooXPosition>();

        internal bool SetAccountMode(WooXAccountMode mode, CancellationToken token, out string error)
            => this.Send<WooXResponseData>(HttpMethod.Post, StringTable.AccountModePath(), new { accountMode = mode }, token, out error)?.IsSuccess == true;

        internal bool SetPositionMode(WooXAccountPositionMode mode, CancellationToken token, out string error)
            => this.Send<WooXResponseData>(HttpMethod.Post, StringTable.PositionModePath(), new { positionMode = mode }, token, out error)?.IsSuccess == true;

        internal bool SetLeverage(double leverage, CancellationToken token, out string error)
            => this.Send<WooXResponseData>(HttpMethod.Post, StringTable.LeveragePath(), new { leverage }, token, out error)?.IsSuccess == true;

        public WooXTickerInfo[] GetTickers(CancellationToken token, out string error)
            => this.Send<WooXRestResponse<WooXTickerInfo[]>>(HttpMethod.Get, StringTable.TickersPath(), null, token, out error)?.Result ?? Array.Empty<WooXTickerInfo>();

        internal bool TryGetQuote(WooXSymbol symbol, out WooXQuote quote) => this.Connector.TryGetLastQuote(symbol, out quote);

        // ---- orders ----

        internal WooXOrder[] GetOpenOrders(CancellationToken token, out string error)
            => this.Send<WooXRestResponse<WooXOrder[]>>(HttpMethod.Get, StringTable.OrdersPath(), Query((StringTable.StatusParam(), WooXOrderStatus.Incomplete.GetEnumMember())), token, out error)?.Result ?? Array.Empty<WooXOrder>();

        internal WooXAlgoOrderItem[] GetOpenAlgoOrders(CancellationToken token, out string error)
            => this.Send<WooXRestResponse<WooXAlgoOrderItem[]>>(HttpMethod.Get, StringTable.AlgoOrdersPath(), Query((StringTable.StatusParam(), WooXOrderStatus.Incomplete.GetEnumMember())), token, out error)?.Result ?? Array.Empty<WooXAlgoOrderItem>();

        /// <summary>Sends the order under the exchange's keys (unset members are not sent).</summary>
        internal WooXOrderResponse PlaceOrder(WooXOrderRequest request, CancellationToken token)
            => this.Send<WooXOrderResponse>(HttpMethod.Post, request.IsAlgoOrdersRequest ? StringTable.AlgoOrderPath() : StringTable.OrderPath(), new
            {
                symbol = request.Symbol, side = request.Side, type = request.Type, algoType = request.AlgoType, price = request.Price,
                triggerPrice = request.TriggerPrice, quantity = request.OrderQuantity, amount = request.OrderAmount, reduceOnly = request.ReduceOnly,
                visibleQuantity = request.VisibleQuantity, orderTag = request.OrderTag, positionSide = request.PositionMode,
                callbackValue = request.CallbackValue, activatedPrice = request.ActivatedPrice, childOrders = request.ChildOrders
            }, token, out _);

        internal WooXResponseData CancelOrder(WooXCancelOrderRequest request, CancellationToken token)
            => this.Send<WooXResponseData>(HttpMethod.Delete, request.IsAlgoOrderRequest ? StringTable.AlgoOrderPath() : StringTable.OrderPath(),
                Query((StringTable.SymbolParam(), request.Symbol), (StringTable.OrderIdParam(), request.OrderId)), token, out _);

        internal WooXResponseData CancelAllOrders(WooXCancelOrderRequest request, CancellationToken token)
            => this.Send<WooXResponseData>(HttpMethod.Delete, StringTable.OrdersPath(), Query((StringTable.SymbolParam(), request.Symbol)), token, out _);

        internal WooXResponseData CancelAllAlgoOrders(WooXCancelOrderRequest request, CancellationToken token)
            => this.Send<WooXResponseData>(HttpMethod.Delete, StringTable.AlgoOrdersPath(), Query((StringTable.SymbolParam(), request.Symbol)), token, out _);

        // ---- history ----

        internal WooXTrade[] GetTradesHistory(DateTime from, DateTime to, Action<WooXProgress> progress, CancellationToken token, out string error)
            => this.LoadHistory<WooXTrade>(StringTable.TradesPath(), from, to, progress, token, out error);

        internal WooXOrder[] GetOrdersHistory(DateTime from, DateTime to, Action<WooXProgress> progress, CancellationToken token, out string error)
            => this.LoadHistory<WooXOrder>(StringTable.OrdersPath(), from, to, progress, token, out error);

        internal WooXAlgoOrderItem[] GetAlgoOrdersHistory(DateTime from, DateTime to, Action<WooXProgress> progress, CancellationToken token, out string error)
            => this.LoadHistory<WooXAlgoOrderItem>(StringTable.AlgoOrdersPath(), from, to, progress, token, out error);

        internal global::WooXVendor.API.Core.WooXAssetHistoryItem[] GetAssetHistory(string balanceToken, WooXAssetHistoryType type, WooXAssetHistoryTokenSide tokenSide, WooXAssetHistoryStatus status, DateTime from, DateTime to, CancellationToken token, out string error)
            => this.LoadHistory<global::WooXVendor.API.Core.WooXAssetHistoryItem>(StringTable.AssetHistoryPath(), from, to, null, token, out error,
                (StringTable.TokenParam(), balanceToken), (StringTable.TypeParam(), type.GetEnumMember()), (StringTable.TokenSideParam(), tokenSide.GetEnumMember()), (StringTable.StatusParam(), status.GetEnumMember()));

        internal WooXTransfer[] GetInternalTransfers(DateTime from, DateTime to, CancellationToken token, out string error)
            => this.LoadHistory<WooXTransfer>(StringTable.TransfersPath(), from, to, null, token, out error);

        /// <summary>The rows of [from, to], page by page, until a page comes short; progress is the share of the total loaded.</summary>
        private T[] LoadHistory<T>(string path, DateTime from, DateTime to, Action<WooXProgress> progress, CancellationToken token, out string error, params (string, string)[] filters)
        {
            var rows = new List<T>();
            error = null;
            for (int page = 1; !token.IsCancellationRequested; page++)
            {
                var query = filters.Concat(new[]
                {
                    (StringTable.StartTimeParam(), from.ToUnixMilliseconds().ToString(CultureInfo.InvariantCulture)),
                    (StringTable.EndTimeParam(), to.ToUnixMilliseconds().ToString(CultureInfo.InvariantCulture)),
                    (StringTable.PageParam(), page.ToString(CultureInfo.InvariantCulture)),
                    (StringTable.SizeParam(), PageSize.ToString(CultureInfo.InvariantCulture))
                }).ToArray();
                var response = this.Send<WooXRestResponse<WooXPagedResponse<T[]>>>(HttpMethod.Get, path, Query(query), token, out error);
                var result = response?.Result;
                if (!string.IsNullOrEmpty(error) || result?.Rows == null)
                    break;
                rows.AddRange(result.Rows);
                if (result.Meta != null)
                    progress?.Invoke(new WooXProgress(result.Meta.ProgressPercent));
                if (result.Rows.Length < PageSize)
                    break;
            }
            return rows.ToArray();
        }

        // ---- private stream ----

        internal void Subscribe(WooXExecutionReportHandler handler) => this.executionReport += handler;
        internal void Subscribe(WooXAlgoOrderHandler handler) => this.algoOrder += handler;
        internal void Subscribe(WooXPositionHandler handler) => this.position += handler;
        internal void Subscribe(WooXBalanceUpdateHandler handler) => this.balanceUpdate += handler;
        internal void Subscribe(WooXAccountInfoHandler handler) => this.accountInfo += handler;
        internal void Unsubscribe(WooXExecutionReportHandler handler) { this.executionReport -= handler; this.StopWhenUnused(); }
        internal void Unsubscribe(WooXAlgoOrderHandler handler) { this.algoOrder -= handler; this.StopWhenUnused(); }
        internal void Unsubscribe(WooXPositionHandler handler) { this.position -= handler; this.StopWhenUnused(); }
        internal void Unsubscribe(WooXBalanceUpdateHandler handler) { this.balanceUpdate -= handler; this.StopWhenUnused(); }
        internal void Unsubscribe(WooXAccountInfoHandler handler) { this.accountInfo -= handler; this.StopWhenUnused(); }

        /// <summary>The private stream is closed once no handler is left (the vendor's Disconnect unsubscribes them all).</summary>
        private void StopWhenUnused()
        {
            if (this.executionReport == null && this.algoOrder == null && this.position == null && this.balanceUpdate == null && this.accountInfo == null)
                this.StopPrivateStream();
        }

        /// <summary>Opens the private stream (the part's WooXWebSocketClient), authenticates and subscribes the account's topics.</summary>
        internal void StartPrivateStream(CancellationToken token)
        {
            this.StopPrivateStream();
            try
            {
                var socket = new WooXPrivateStream(this.Configuration.TradingWs);
                socket.MessageReceived += this.OnPrivateMessage;
                this.privateSocket = socket;
                if (!socket.Connect(token, out string error))
                {
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(error, LoggingLevel.Error, this.Configuration.ConnectionName);
                    this.StopPrivateStream();
                    return;
                }
                var timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString(CultureInfo.InvariantCulture);
                socket.Request(new JObject
                {
                    ["id"] = "auth",
                    ["event"] = "auth",
                    ["params"] = new JObject { ["apikey"] = this.Configuration.ApiKey, ["sign"] = Sign(this.Configuration.SecretKey, "|" + timestamp), ["timestamp"] = timestamp }
                });
                foreach (var topic in PrivateTopics)
                    socket.Request(new JObject { ["id"] = topic, ["event"] = "subscribe", ["topic"] = topic });
            }
            catch (Exception ex) when (ex is OperationCanceledException or UriFormatException or ArgumentException)
            {
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, nameof(StartPrivateStream), LoggingLevel.Error, this.Configuration.ConnectionName);
                this.StopPrivateStream();
            }
        }

        internal void StopPrivateStream()
        {
            this.privateSocket?.Disconnect();
            this.privateSocket = null;
        }

        /// <summary>The private stream's socket: the part's client (pings, pongs, ordered delivery) with its send open to the account's requests.</summary>
        private sealed class WooXPrivateStream : WooXWebSocketClient
        {
            internal WooXPrivateStream(string url) : base(url) { }

            internal void Request(JObject message) => this.Send(message);
        }

        /// <summary>Hands a topic's data to the topic's handlers.</summary>
        private void OnPrivateMessage(JObject message)
        {
            var data = message["data"] as JObject;
            if (data == null)
                return;
            switch ((string)message["topic"])
            {
                case "executionreport":
                    this.executionReport?.Invoke(data.ToObject<WooXExecutionReport>());
                    break;
                case "algoexecutionreportv2":
                    this.algoOrder?.Invoke(data.ToObject<API.Models.WooXAlgoOrder>());
                    break;
                case "position":
                    this.position?.Invoke(data.ToObject<WooXPositionUpdate>());
                    break;
                case "balance":
                    this.balanceUpdate?.Invoke(data.ToObject<WooXBalanceUpdate>());
                    break;
                case "accountinfo":
                    this.accountInfo?.Invoke(data.ToObject<global::WooXVendor.API.Models.WooXAccountInfo>());
                    break;
            }
        }

        // ---- REST ----

        private static (string, string)[] Query(params (string Key, string Value)[] parameters) => parameters.Where(p => p.Value != null).ToArray();

        /// <summary>
        /// A signed request: GET/DELETE carry their parameters ((key, value) pairs) in the query, POST its object as JSON
        /// body. A request that fails on the way is an answer with its message.
        /// </summary>
        private T Send<T>(HttpMethod method, string path, object parameters, CancellationToken token, out string error) where T : WooXResponseBase, new()
        {
            T response;
            try
            {
                var query = parameters is (string, string)[] pairs
                    ? string.Join("&", pairs.OrderBy(p => p.Item1, StringComparer.Ordinal).Select(p => Uri.EscapeDataString(p.Item1) + "=" + Uri.EscapeDataString(p.Item2)))
                    : string.Empty;
                var body = method == HttpMethod.Post ? JsonConvert.SerializeObject(parameters, this.jsonSettings) : null;
                var url = this.Configuration.RestAPI.TrimEnd('/') + "/" + path + (query.Length > 0 ? "?" + query : string.Empty);
                var timestamp = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString(CultureInfo.InvariantCulture);
                using var request = new HttpRequestMessage(method, url);
                request.Headers.Add(ApiKeyHeader, this.Configuration.ApiKey);
                request.Headers.Add(TimestampHeader, timestamp);
                request.Headers.Add(SignatureHeader, Sign(this.Configuration.SecretKey, (body ?? query) + "|" + timestamp));
                if (body != null)
                    request.Content = new StringContent(body, Encoding.UTF8, "application/json");
                using var answer = this.privateHttp.Send(request, token);
                using var reader = new System.IO.StreamReader(answer.Content.ReadAsStream(token));
                var text = reader.ReadToEnd();
                response = JsonConvert.DeserializeObject<T>(text, this.readSettings) ?? new T { Message = answer.ReasonPhrase };
            }
            catch (Exception ex) when (ex is HttpRequestException or OperationCanceledException or JsonException or UriFormatException or System.IO.IOException)
            {
                response = new T { Message = ex.Message };
            }
            error = response.FormattedError;
            return response;
        }

        private static string Sign(string secret, string text)
            => Convert.ToHexString(HMACSHA256.HashData(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(text))).ToLowerInvariant();
    }
}
