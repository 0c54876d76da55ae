/*
 * Bridges the exchange's signed REST API and an authenticated WebSocket feed for account data.
 * Connect first runs the base connection, then opens the socket, wires the socket handlers and
 * authenticates with the private JWT; Disconnect undoes those steps in reverse. Order, leverage,
 * profile and history calls each build a signed RabbitLinkerRequest and pass it through
 * SendRequest, which picks a query string or a JSON body by HTTP method. History calls page
 * through results with LoadHistory, while pushed account snapshots are split by HandleMessage into
 * order, position, trade and profile events.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading;
using QuaroTro.API;
using TradingPlatform.BusinessLayer;
using WebSocket4Net;

namespace QuaroTro;

internal class RabbitLinkerWs : RabbitLinkerBase
{
    private const string SignatureHeader = "RBT-SIGNATURE";
    private const string ApiKeyHeader = "RBT-API-KEY";
    private const string TimestampHeader = "RBT-TS";

    private readonly RabbitLinker linker;
    private readonly RabbitWebSocket webSocket;

    /// <summary>
    /// Reports connected only while the base connection holds and the socket is Open, so a dropped
    /// socket alone makes this false.
    /// </summary>
    internal override bool IsConnected =>
        base.IsConnected && webSocket.State == WebSocketState.Open;

    internal event OnOrderCallback? OnOrder;

    internal event OnPositionCallback? OnPosition;

    internal event OnProfileCallback? OnProfile;

    internal event OnTradeCallback? OnTrade;

    public RabbitLinkerWs(RabbitLinker linker) : base(linker)
    {
        this.linker = linker;
        webSocket = new RabbitWebSocket(this.linker.Ws);
    }

    /// <summary>
    /// Returns false at the first failing step, with error taken from that step; the socket is not
    /// opened if the base connect fails.
    /// </summary>
    internal override bool Connect(CancellationToken token, out string? error)
    {
        if (!base.Connect(token, out error))
            return false;

        if (!webSocket.Connect(token, out error))
            return false;

        // Handlers are attached before authentication so no message that follows the login is
        // missed; Disconnect removes them again.
        webSocket.OnError += HandleError;
        webSocket.OnRawMessage += HandleMessage;

        return webSocket.Authenticate(linker.PrivateJWT, token, out error);
    }

    /// <summary>
    /// Handlers are detached before the socket closes, so no event is raised while the connection
    /// is being torn down.
    /// </summary>
    internal override void Disconnect()
    {
        if (webSocket != null) {
            webSocket.OnError -= HandleError;
            webSocket.OnRawMessage -= HandleMessage;

            webSocket.Disconnect();
        }

        base.Disconnect();
    }

    /// <summary>
    /// A null result from the server is turned into an empty array, so callers must check error to
    /// tell a failure from an account with no profiles.
    /// </summary>
    internal RabbitProfile[] GetProfile(CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.ProfileEndpoint(), HttpMethod.Get, linker.SecretKey);

        var response = SendRequest<RabbitProfile[]>(request, token);

        error = response.Error;
        return response.Result ?? [];
    }

    /// <summary>
    /// Unlike GetProfile, this passes a null result through unchanged.
    /// </summary>
    internal RabbitProfile[]? SetLeverage(RabbitSymbol symbol, double leverage, CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.LeverageEndpoint(), HttpMethod.Put, linker.SecretKey)
            .AddParameter(RabbitStrings.SymbolParameter(), symbol.Id)
            .AddParameter(RabbitStrings.LeverageParameter(), leverage);

        var response = SendRequest<RabbitProfile[]>(request, token);

        error = response.Error;
        return response.Result;
    }

    /// <summary>
    /// Both bounds are sent in microseconds, and pages of 1000 are requested until a short page
    /// arrives; a null symbol leaves the symbol filter off, so fills for every symbol are loaded.
    /// </summary>
    internal RabbitFill[] GetFills(RabbitSymbol? symbol, DateTime from, DateTime to, CancellationToken token, out string? error, Action<float>? progress = null)
    {
        const int limit = 1000;

        var start = ToUnixMicroseconds(from);
        var end = ToUnixMicroseconds(to);
        return LoadHistory<RabbitFill>
        (
            page => RequestFills(symbol, start, end, page, limit, token),
            from,
            to,
            limit,
            token,
            out error,
            progress
        );
    }

    internal RabbitFill[] GetFills(DateTime from, DateTime to, CancellationToken token, out string? error, Action<float>? progress = null) =>
        GetFills(null, from, to, token, out error, progress);

    /// <summary>
    /// Pages through order history in the same way as GetFills, 1000 orders per request, with no
    /// symbol filter.
    /// </summary>
    internal RabbitOrder[] GetOrdersHistory(DateTime from, DateTime to, CancellationToken token, out string? error, Action<float>? progress = null)
    {
        const int limit = 1000;

        var start = ToUnixMicroseconds(from);
        var end = ToUnixMicroseconds(to);

        return LoadHistory<RabbitOrder>(
            page => RequestOrders(start, end, page, limit, token),
            from,
            to,
            limit,
            token,
            out error,
            progress
        );
    }

    /// <summary>
    /// The operation type is sent as its enum member string, so only one type is fetched per call.
    /// </summary>
    internal RabbitBalanceHistory[] GetBalanceHistory(RabbitBalanceHistoryType type, DateTime from, DateTime to, CancellationToken token, out string? error, Action<float>? progress = null)
    {
        const int limit = 1000;

        var start = ToUnixMicroseconds(from);
        var end = ToUnixMicroseconds(to);

        return LoadHistory<RabbitBalanceHistory>(
            page => RequestBalanceHistory(type, start, end, page, limit, token),
            from,
            to,
            limit,
            token,
            out error,
            progress
        );
    }

    /// <summary>
    /// Only fields that are set are sent; the server replies with an array, and only its first
    /// order is returned, or null when the array is empty or missing.
    /// </summary>
    internal RabbitOrder? PlaceOrder(RabbitPlaceOrder order, CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.OrdersEndpoint(), HttpMethod.Post, linker.SecretKey)
            .AddParameter(RabbitStrings.SymbolParameter(), order.SymbolInfo.Id);

        if (order.Price is not null) request.AddParameter(RabbitStrings.PriceParameter(), order.Price.Value);
        if (order.TriggerPrice is not null) request.AddParameter(RabbitStrings.TriggerPriceParameter(), order.TriggerPrice.Value);
        if (order.Side is not null) request.AddParameter(RabbitStrings.SideParameter(), order.Side.Value.GetEnumMember());
        if (order.TimeInForce is not null) request.AddParameter(RabbitStrings.TimeInForceParameter(), order.TimeInForce.Value.GetEnumMember());
        if (order.OrderType is not null) request.AddParameter(RabbitStrings.OrderTypeParameter(), order.OrderType.Value.GetEnumMember());

        // Size takes precedence: when both are set, SizePercent is dropped from the request.
        if (order.Size is not null)
            request.AddParameter(RabbitStrings.SizeParameter(), order.Size.Value);
        else if (order.SizePercent is not null)
            request.AddParameter(RabbitStrings.SizePercentParameter(), order.SizePercent.Value);

        if (!string.IsNullOrEmpty(order.ClientOrderId)) request.AddParameter(RabbitStrings.ClientOrderIdParameter(), order.ClientOrderId);

        var response = SendRequest<RabbitOrder[]>(request, token);

        error = response.Error;
        return response.Result?.FirstOrDefault();
    }

    /// <summary>
    /// The order id is added only when non-empty, so with an empty id the request carries just the
    /// symbol.
    /// </summary>
    internal RabbitOrder? CancelOrder(RabbitCancelOrder order, CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.OrdersEndpoint(), HttpMethod.Delete, linker.SecretKey)
            .AddParameter(RabbitStrings.SymbolParameter(), order.SymbolInfo.Id);

        if (!string.IsNullOrEmpty(order.OrderId)) request.AddParameter(RabbitStrings.OrderIdParameter(), order.OrderId);

        var response = SendRequest<RabbitOrder[]>(request, token);

        error = response.Error;
        return response.Result?.FirstOrDefault();
    }

    /// <summary>
    /// Sends only the price, trigger price, size and order id that are set; side, type and time in
    /// force cannot be changed through this call.
    /// </summary>
    internal RabbitOrder? ModifyOrder(RabbitModifyOrder order, CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.OrdersEndpoint(), HttpMethod.Put, linker.SecretKey)
            .AddParameter(RabbitStrings.SymbolParameter(), order.SymbolInfo.Id);

        if (order.Price is not null) request.AddParameter(RabbitStrings.PriceParameter(), order.Price.Value);
        if (order.TriggerPrice is not null) request.AddParameter(RabbitStrings.TriggerPriceParameter(), order.TriggerPrice.Value);

        if (order.Size is not null)
            request.AddParameter(RabbitStrings.SizeParameter(), order.Size.Value);
        else if (order.SizePercent is not null)
            request.AddParameter(RabbitStrings.SizePercentParameter(), order.SizePercent.Value);

        if (!string.IsNullOrEmpty(order.OrderId)) request.AddParameter(RabbitStrings.OrderIdParameter(), order.OrderId);

        var response = SendRequest<RabbitOrder[]>(request, token);

        error = response.Error;
        return response.Result?.FirstOrDefault();
    }

    /// <summary>
    /// The reply body is read as a plain object and ignored; success is taken from the response
    /// status alone.
    /// </summary>
    internal bool CancelAllOrders(CancellationToken token, out string? error)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.CancelAllEndpoint(), HttpMethod.Delete, linker.SecretKey);

        var response = SendRequest<object>(request, token);

        error = response.Error;
        return response.IsSuccess;
    }

    /// <summary>
    /// The channel name is the account channel, the separator and the profile id joined, so each
    /// profile needs its own subscription.
    /// </summary>
    internal void SubscribeAccount(long profileId, CancellationToken token) =>
        webSocket.Send(new RabbitWsRequest
        {
            Subscribe = new RabbitWsSubscribe
            {
                Channel = $"{RabbitStrings.AccountChannel()}{RabbitStrings.ChannelSeparator()}{profileId}"
            }
        }, RabbitStrings.AccountChannel(), token);

    /// <summary>
    /// The page index and limit are cast to long, and the symbol filter is appended only when a
    /// symbol is given.
    /// </summary>
    private RabbitResponse<RabbitFill[]> RequestFills(
        RabbitSymbol? symbol,
        long start,
        long end,
        int page,
        int limit,
        CancellationToken token)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.FillsEndpoint(), HttpMethod.Get, linker.SecretKey)
            .AddParameter(RabbitStrings.StartTimeParameter(), start)
            .AddParameter(RabbitStrings.EndTimeParameter(), end)
            .AddParameter(RabbitStrings.LimitParameter(), (long)limit)
            .AddParameter(RabbitStrings.PageParameter(), (long)page);

        if (symbol is not null)
            request.AddParameter(RabbitStrings.SymbolParameter(), symbol.Id);

        return SendRequest<RabbitFill[]>(request, token);
    }

    private RabbitResponse<RabbitOrder[]> RequestOrders(
        long start,
        long end,
        int page,
        int limit,
        CancellationToken token)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.OrdersEndpoint(), HttpMethod.Get, linker.SecretKey)
            .AddParameter(RabbitStrings.StartTimeParameter(), start)
            .AddParameter(RabbitStrings.EndTimeParameter(), end)
            .AddParameter(RabbitStrings.LimitParameter(), (long)limit)
            .AddParameter(RabbitStrings.PageParameter(), (long)page);

        return SendRequest<RabbitOrder[]>(request, token);
    }

    private RabbitResponse<RabbitBalanceHistory[]> RequestBalanceHistory(
        RabbitBalanceHistoryType type,
        long start,
        long end,
        int page,
        int limit,
        CancellationToken token)
    {
        var request = new RabbitLinkerRequest(linker.Rest, RabbitStrings.BalanceOperationsEndpoint(), HttpMethod.Get, linker.SecretKey)
            .AddParameter(RabbitStrings.OperationTypesParameter(), type.GetEnumMember())
            .AddParameter(RabbitStrings.StartTimeParameter(), start)
            .AddParameter(RabbitStrings.EndTimeParameter(), end)
            .AddParameter(RabbitStrings.LimitParameter(), (long)limit)
            .AddParameter(RabbitStrings.PageParameter(), (long)page);

        return SendRequest<RabbitBalanceHistory[]>(request, token);
    }

    /// <summary>
    /// Ignores messages from other channels and any message flagged to be ignored, then
    /// deserializes the payload as a profile snapshot and raises events for each part it contains.
    /// </summary>
    private void HandleMessage(ref JsonElement message, string rawMessage, string channel, bool ignore)
    {
        if (channel != RabbitStrings.AccountChannel())
            return;

        if (ignore)
            return;

        var profile = JsonSerializer.Deserialize<RabbitWsMessage<RabbitProfile>>(message, SerializerOptions)?.Data;
        if (profile == null)
            return;

        // Events are raised only when the snapshot carries that section and someone is subscribed,
        // so the loops are skipped when there are no listeners.
        if (profile.HasOpenOrders && OnOrder != null) {
            foreach (var order in profile.OpenOrders)
                OnOrder?.Invoke(order);
        }

        if (profile.HasOpenPositions && OnPosition != null) {
            foreach (var position in profile.OpenPositions)
                OnPosition?.Invoke(position);
        }

        if (profile.HasFills && OnTrade != null) {
            foreach (var fill in profile.Fills) {
                // A fill gets its order type from an open order with the same id whose status is
                // Closed; if no such order is in this snapshot, the fill keeps whatever type it
                // already had.
                if (profile.HasOpenOrders) {
                    var order = profile.OpenOrders.FirstOrDefault(o =>
                        o.Status.GetValueOrDefault() == QuavaBexOrderStatus.Closed && o.Id == fill.OrderId);
                    if (order != null)
                        fill.OrderType = order.OrderType;
                }

                OnTrade?.Invoke(fill);
            }
        }

        // The profile event fires after the order, position and trade events, and only when the
        // snapshot carries profile info.
        if (profile.HasProfileInfo)
            OnProfile?.Invoke(profile);
    }

    /// <summary>
    /// Blocks on each task's Result, so the calling thread waits for the HTTP reply; cancellation
    /// flows through the token passed to the HTTP call.
    /// </summary>
    private RabbitResponse<T> SendRequest<T>(RabbitLinkerRequest request, CancellationToken token)
    {
        return Execute<RabbitResponse<T>>(() =>
        {
            // GET parameters travel in the URL query, and every other method sends them as a UTF-8
            // JSON body to the bare URL.
            if (request.Method == HttpMethod.Get) {
                using var client = CreateClient(request);
                return client.GetAsync(request.UrlAndQuery, token)?.Result;
            }

            var parameters = request.GetParameters(false);
            using var postClient = CreateClient(request);
            using var content = new StringContent(JsonSerializer.Serialize(parameters, SerializerOptions), Encoding.UTF8, RabbitStrings.JsonMediaType());
            using var message = new HttpRequestMessage(request.Method, request.Url) { Content = content };
            return postClient.SendAsync(message, token)?.Result;
        }, token, true);
    }

    /// <summary>
    /// A new client is built for every request because the signature and expiry headers differ per
    /// call and are set as default headers.
    /// </summary>
    private HttpClient CreateClient(RabbitLinkerRequest request)
    {
        var client = new HttpClient();
        // The timestamp header carries an expiry 60 seconds past the current UTC time rather than
        // the current time, and that same value is signed, so the request stays valid for one
        // minute.
        var expiration = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixSeconds() + 60L;
        client.DefaultRequestHeaders.Add(SignatureHeader, request.Sign(expiration));
        client.DefaultRequestHeaders.Add(ApiKeyHeader, linker.ApiKey);
        client.DefaultRequestHeaders.Add(TimestampHeader, expiration.ToString());
        return client;
    }

    /// <summary>
    /// Requests pages from 0 upward and stops on cancellation, a null response, an empty or null
    /// page, or a page shorter than limit. With limit 1000 and pages of 1000, 1000 and 350 items,
    /// three requests yield 2350 items. With exactly 2000 items, a third request returns an empty
    /// page and ends the loop.
    /// </summary>
    private T[] LoadHistory<T>(
        Func<int, RabbitResponse<T[]>> loadPage,
        DateTime from,
        DateTime to,
        int limit,
        CancellationToken token,
        out string? error,
        Action<float>? progress = null) where T : IRabbitTimeItem
    {
        error = null;
        var items = new List<T>();
        var page = 0;
        var hasMore = true;

        while (hasMore && !token.IsCancellationRequested)
        {
            var response = loadPage(page);
            if (token.IsCancellationRequested || response == null)
                break;

            // error holds the error of the last response read, so an earlier page's error is lost
            // if a later page succeeds.
            error = response.Error;
            if (response.Result == null || response.Result.Length == 0)
                break;

            items.AddRange(response.Result);

            // Progress comes from the time of the last item on the page. For a ten-hour range
            // whose latest page ends two hours after from, the reported value is 100 − 20 = 80.
            var lastTime = response.Result[^1].Time;
            var totalTicks = to.Ticks - from.Ticks;
            var loadedTicks = (lastTime - from).Ticks;
            progress?.Invoke(100f - loadedTicks * 100f / totalTicks);

            page++;
            hasMore = response.Result.Length == limit;
        }

        // Items are sorted by Time ascending whatever order the pages came in; List.Sort is not
        // stable, so items with equal times may change order.
        items.Sort((left, right) => left.Time.CompareTo(right.Time));
        return items.ToArray();
    }

    /// <summary>
    /// Precision is limited to milliseconds, so 1500 ms becomes 1,500,000 µs, and any
    /// sub-millisecond part of the DateTime is dropped.
    /// </summary>
    private static long ToUnixMicroseconds(DateTime dateTime) =>
        dateTime.ToUnixMilliseconds() * 1000L;
}
