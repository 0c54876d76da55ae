using System.Net.Http;
using System.Text;
using System.Text.Json;
using DeltaVendor.API;
using DeltaVendor.API.Requests;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using TradingPlatform.BusinessLayer;
using 냎;
using 냶;

namespace DeltaVendor.WebServer;

/// <summary>
/// The keyed connection (the part's 냎.냎납, not in the repository): the public client plus the user's account over
/// signed REST requests (DeltaPrivateRequestBuilder: api-key, timestamp and signature headers) and the private
/// stream, signed in with the same key (DeltaAuthRequest), whose order, position and margin (balance) updates it raises.
/// </summary>
internal class DeltaTradingClient : DeltaMarketClient
{
    private const string ApiKeyHeader = "api-key";
    private const string TimestampHeader = "timestamp";
    private const string SignatureHeader = "signature";

    private readonly VendorConnectionInfo info;
    private readonly DeltaStreamListener privateListener;
    private IStreamConnectionManager privateStreamManager;

    internal event Action<DeltaOrder> OrderReceived;
    internal event Action<DeltaPosition> PositionReceived;
    internal event Action<API.Common.WalletBalance> BalanceReceived;

    public DeltaTradingClient(VendorConnectionInfo connectionInfo)
        : base(connectionInfo)
    {
        this.info = connectionInfo;
        // A manager of its own (keyed by the account), so the private stream gets the private adapter.
        this.privateListener = new DeltaStreamListener(connectionInfo.ConnectionName + DeltaApiEndpoints.Live, connectionInfo.Ws + "|" + connectionInfo.ApiKey);
    }

    /// <summary>Opens the public stream, checks the key on the account's profile, then signs in on the private stream and follows orders, positions and margins.</summary>
    internal override bool Connect(CancellationToken cancellationToken, out string error)
    {
        if (!base.Connect(cancellationToken, out error))
            return false;

        if (this.GetProfile(cancellationToken, out error) == null)
            return this.IsConnected = false;

        this.privateStreamManager = StreamConnectionManagerFactory.RegisterListener(this.privateListener, new StreamConnectionManagerConfig
        {
            Endpoint = this.info.Ws,
            Limits = new StreamConnectionManagerLimits(10, 100, 200),
            PingPeriod = TimeSpan.FromSeconds(30),
            IsReconnectionAllowedPredicate = _ => true,
            StreamAdapterFactory = _ => new DeltaStreamConnectionAdapterPrivate(this.jsonOptions, this.info.ConnectionName, this.info.ApiKey)
        });
        this.privateListener.OnMessageEvent += this.OnPrivateMessage;
        this.privateStreamManager.Error += this.OnStreamError;
        this.privateStreamManager.Log += this.OnStreamLog;

        var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixSeconds();
        var auth = new DeltaAuthRequest
        {
            Payload = new DeltaAuthPayload
            {
                ApiKey = this.info.ApiKey,
                Timestamp = timestamp,
                Sign = HmacSigner.ComputeHmacSha256Hex(this.info.SecretKey, HttpMethod.Get.ToString() + timestamp + DeltaApiEndpoints.Live)
            }
        };
        var reply = this.privateStreamManager.SendRequest(new StreamConnectionKey(this.info.ApiKey), auth, cancellationToken) as JsonDocument;
        var response = reply?.Deserialize<DeltaWebSocketResponse>(this.jsonOptions);
        if (response == null || !response.IsSucess)
        {
            error = response?.Message ?? this.LastErrorMessage ?? "No answer to the sign-in on the private stream";
            return this.IsConnected = false;
        }

        // The connection counts as made once the account's order, position and margin streams are followed.
        using var subscribed = new ManualResetEventSlim(false);
        this.privateStreamManager.Subscribe(this.privateListener, new[]
        {
            new StreamMetadata { Name = Delta.API.Channels.Orders, Topic = this.info.ApiKey },
            new StreamMetadata { Name = Delta.API.Channels.Positions, Topic = this.info.ApiKey },
            new StreamMetadata { Name = Delta.API.Channels.Margins, Topic = this.info.ApiKey }
        }, () => subscribed.Set());
        try
        {
            subscribed.Wait(TimeSpan.FromSeconds(10), cancellationToken);
        }
        catch (OperationCanceledException)
        {
        }
        return true;
    }

    internal override void Disconnect()
    {
        this.privateListener.OnMessageEvent -= this.OnPrivateMessage;
        if (this.privateStreamManager != null)
        {
            this.privateStreamManager.Error -= this.OnStreamError;
            this.privateStreamManager.Log -= this.OnStreamLog;
            StreamConnectionManagerFactory.UnregisterListener(this.privateListener);
        }
        this.privateStreamManager = null;
        base.Disconnect();
    }

    private void OnPrivateMessage(StreamMetadata metadata, object message)
    {
        switch (message)
        {
            case DeltaOrder order:
                this.OrderReceived?.Invoke(order);
                break;
            case DeltaPosition position:
                this.PositionReceived?.Invoke(position);
                break;
            case API.Common.WalletBalance balance:
                this.BalanceReceived?.Invoke(balance);
                break;
        }
    }

    internal API.Common.UserProfile GetProfile(CancellationToken token, out string error)
        => this.Send<API.Common.UserProfile>(this.Request(DeltaApiEndpoints.Profile, HttpMethod.Get), token, out error);

    internal API.Common.WalletBalance[] GetWalletBalances(CancellationToken token, out string error)
        => this.Send<API.Common.WalletBalance[]>(this.Request(DeltaApiEndpoints.WalletBalances, HttpMethod.Get), token, out error) ?? Array.Empty<API.Common.WalletBalance>();

    /// <summary>The account's working orders, page by page.</summary>
    internal DeltaOrder[] GetOpenOrders(CancellationToken token, out string error)
        => this.LoadAllPages<DeltaOrder>(after =>
        {
            using var request = this.Request(DeltaApiEndpoints.Orders, HttpMethod.Get).AddParameter(DeltaApiParameters.PageSize, 1000L);
            if (after != null)
                request.AddParameter(DeltaApiParameters.After, after);
            return this.SendPrivateRequest<DeltaOrder[]>(request, token);
        }, token, out error);

    internal DeltaPosition[] GetPositions(CancellationToken token, out string error)
        => this.Send<DeltaPosition[]>(this.Request(DeltaApiEndpoints.PositionsMargined, HttpMethod.Get), token, out error) ?? Array.Empty<DeltaPosition>();

    internal DeltaFill[] GetFills(DateTime from, DateTime to, CancellationToken token, out string error)
        => this.LoadAllPages<DeltaFill>(after =>
        {
            using var request = this.Request(DeltaApiEndpoints.Fills, HttpMethod.Get)
                .AddParameter(DeltaApiParameters.StartTime, from.ToUnixMilliseconds() * 1000)
                .AddParameter(DeltaApiParameters.EndTime, to.ToUnixMilliseconds() * 1000)
                .AddParameter(DeltaApiParameters.PageSize, 1000L);
            if (after != null)
                request.AddParameter(DeltaApiParameters.After, after);
            return this.SendPrivateRequest<DeltaFill[]>(request, token);
        }, token, out error);

    /// <summary>Places an order; only the values the request sets are sent.</summary>
    internal DeltaOrder PlaceOrder(DeltaPlaceOrderRequest order, CancellationToken token, out string error)
    {
        var request = this.Request(DeltaApiEndpoints.Orders, HttpMethod.Post)
            .AddParameter(DeltaApiParameters.ProductId, (long)order.Symbol.Id);
        if (order.Side.HasValue)
            request.AddParameter(DeltaApiParameters.Side, order.Side.Value.GetEnumMember());
        if (order.OrderType.HasValue)
            request.AddParameter(DeltaApiParameters.OrderType, order.OrderType.Value.GetEnumMember());
        if (order.Size.HasValue)
            request.AddParameter(DeltaApiParameters.Size, order.Size.Value);
        if (order.LimitPrice.HasValue)
            request.AddParameter(DeltaApiParameters.LimitPrice, order.LimitPrice.Value);
        if (order.StopOrderType.HasValue)
            request.AddParameter(DeltaApiParameters.StopOrderType, order.StopOrderType.Value.GetEnumMember());
        if (order.StopPrice.HasValue)
            request.AddParameter(DeltaApiParameters.StopPrice, order.StopPrice.Value);
        if (order.TrailAmount.HasValue)
            request.AddParameter(DeltaApiParameters.TrailAmount, order.TrailAmount.Value);
        if (order.TimeInForce.HasValue)
            request.AddParameter(DeltaApiParameters.TimeInForce, order.TimeInForce.Value.GetEnumMember());
        if (order.IsPostOnly.HasValue)
            request.AddParameter(DeltaApiParameters.PostOnly, order.IsPostOnly.Value);
        if (order.ReduceOnly.HasValue)
            request.AddParameter(DeltaApiParameters.ReduceOnly, order.ReduceOnly.Value);
        if (order.CloseOnTrigger.HasValue)
            request.AddParameter(DeltaApiParameters.CloseOnTrigger, order.CloseOnTrigger.Value);
        if (!string.IsNullOrEmpty(order.ClientOrderId))
            request.AddParameter(DeltaApiParameters.ClientOrderId, order.ClientOrderId);
        if (order.TakeProfitPrice.HasValue)
            request.AddParameter(DeltaApiParameters.BracketTakeProfitPrice, order.TakeProfitPrice.Value);
        if (order.StopLossPrice.HasValue)
            request.AddParameter(DeltaApiParameters.BracketStopLossPrice, order.StopLossPrice.Value);
        return this.Send<DeltaOrder>(request, token, out error);
    }

    /// <summary>Changes a working order; fields the request leaves unset keep their values.</summary>
    internal DeltaOrder ModifyOrder(OrderModifyRequest order, CancellationToken token, out string error)
    {
        var request = this.Request(DeltaApiEndpoints.Orders, HttpMethod.Put)
            .AddParameter(DeltaApiParameters.Id, long.Parse(order.OrderId))
            .AddParameter(DeltaApiParameters.ProductId, (long)order.Symbol.Id);
        if (order.LimitPrice.HasValue)
            request.AddParameter(DeltaApiParameters.LimitPrice, order.LimitPrice.Value);
        if (order.StopPrice.HasValue)
            request.AddParameter(DeltaApiParameters.StopPrice, order.StopPrice.Value);
        if (order.Size.HasValue)
            request.AddParameter(DeltaApiParameters.Size, order.Size.Value);
        if (order.IsPostOnly.HasValue)
            request.AddParameter(DeltaApiParameters.PostOnly, order.IsPostOnly.Value);
        return this.Send<DeltaOrder>(request, token, out error);
    }

    internal DeltaOrder CancelOrder(OrderCancelRequest order, CancellationToken token, out string error)
        => this.Send<DeltaOrder>(this.Request(DeltaApiEndpoints.Orders, HttpMethod.Delete)
            .AddParameter(DeltaApiParameters.Id, long.Parse(order.OrderId))
            .AddParameter(DeltaApiParameters.ProductId, (long)order.Symbol.Id), token, out error);

    private DeltaPrivateRequestBuilder Request(string path, HttpMethod method)
        => new(this.info.Rest, path, method, this.info.SecretKey, this.jsonOptions);

    private T Send<T>(DeltaPrivateRequestBuilder request, CancellationToken token, out string error)
    {
        using (request)
        {
            var response = this.SendPrivateRequest<T>(request, token);
            error = response.IsSuccess ? null : response.FormattedError;
            if (string.IsNullOrEmpty(error) && !response.IsSuccess)
                error = "The exchange did not accept the request";
            return response.IsSuccess ? response.Result : default;
        }
    }

    /// <summary>
    /// Signs and sends a private request: GET carries its parameters in the query, other methods in a JSON body
    /// serialized as the signature covers it.
    /// </summary>
    private DeltaResponse<T> SendPrivateRequest<T>(DeltaPrivateRequestBuilder request, CancellationToken token)
    {
        return this.ExecuteRequest<DeltaResponse<T>>(() =>
        {
            var timestamp = Core.Instance.TimeUtils.DateTimeUtcNow.ToUnixSeconds();
            var message = new HttpRequestMessage(request.Method, request.Method == HttpMethod.Get ? request.UrlAndQuery : request.Url);
            message.Headers.Add(ApiKeyHeader, this.info.ApiKey);
            message.Headers.Add(TimestampHeader, timestamp.ToString());
            message.Headers.Add(SignatureHeader, request.GetSignature(timestamp));
            if (request.Method != HttpMethod.Get)
                message.Content = new StringContent(JsonSerializer.Serialize(request.GetBodyParameters(), this.jsonOptions), Encoding.UTF8, "application/json");
            using var client = new HttpClient();
            return client.SendAsync(message, token).Result;
        }, token);
    }
}
