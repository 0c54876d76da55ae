using System.Collections.Concurrent;
using System.Globalization;
using System.Net.Http.Headers;
using Google.Protobuf;
using Google.Protobuf.WellKnownTypes;
using LorneRix.API.REST.Contracts;
using LorneRix.API.Websocket.Utils;
using LorneRix.Models;
using Newtonsoft.Json;
using T4Proto.V1.Account;
using T4Proto.V1.Auth;
using T4Proto.V1.Market;
using T4Proto.V1.Orderrouting;
using T4Proto.V1.Service;
using TradingPlatform.BusinessLayer;
using BuySell = T4Proto.V1.Common.BuySell;
using LoginRequest = T4Proto.V1.Auth.LoginRequest;

namespace LorneRix;

/// <summary>
/// The broker client the vendor drives (absent from the repository; written from its calls in LorneRix.cs). The
/// WebSocket (the part's T4WebsocketClient) carries its protobuf envelopes (ClientMessage out, ServerMessage in, a heartbeat every 20 s):
/// login, the REST token, account, position and order streams, market depth and trades, order submit/revise/pull.
/// The REST part serves exchanges, market search and definitions, bars and trade history with the token.
/// </summary>
internal class ValvatixClient
{
    private const int TimeoutSeconds = 30;

    private readonly string prefix;
    private readonly string username;
    private readonly string password;
    private readonly ValvatixEnvironment environment;
    private readonly ConcurrentDictionary<string, TaskCompletionSource<ServerMessage>> pending = new();
    private readonly ConcurrentDictionary<string, ValvatixSymbol> symbolsByMarketId = new();
    private readonly ConcurrentDictionary<string, LorneRixClient.SymbolSubscription> subscriptions = new();
    // The markets whose whole book went to the DOM handlers (the first depth message after subscribing to Level2).
    private readonly ConcurrentDictionary<string, byte> booksSent = new();

    private LorneRixClient.T4WebsocketClient socket;
    private HttpClient http;
    private string userId;
    private volatile bool marketDataOn;

    private Action<ValvatixAccountSummary> accountHandlers;
    private Action<ValvatixPosition> positionHandlers;
    private Action<ValvatixOrderResponse> orderHandlers;
    private Action<ValvatixTrade> tradeHandlers;
    private ValvatixLevel2Handler level2Handlers;
    private ValvatixDomHandler domHandlers;
    private Action<ValvatixSymbol, MarketDepthTrade, DateTime> lastHandlers;
    private Action<ValvatixSymbol, MarketDataPriceLevel> quoteHandlers;
    private Action<ValvatixSymbol, MarketDataSessionStanding, DateTime> sessionHandlers;

    public ValvatixClient(string prefix, string username, string password, ValvatixEnvironment environment)
    {
        this.prefix = prefix;
        this.username = username;
        this.password = password;
        this.environment = environment;
    }

    // The part's keyed stores (src/LorneRixClient/DictionaryStorage.cs, OrderStorage.cs): accounts and positions by id, orders by
    // their unique id; the stream's updates are written into the stored items.
    public LorneRixClient.DictionaryStorage<ValvatixAccountSummary> AccountsProvider { get; } = new();
    public LorneRixClient.DictionaryStorage<ValvatixPosition> PositionsProvider { get; } = new();
    public LorneRixClient.OrderStorage OrdersProvider { get; } = new();

    /// <summary>True once the socket has closed or failed after a successful login.</summary>
    public bool NeedToDisconnect { get; private set; }

    #region Connection

    /// <summary>Opens the socket, logs in, takes the REST token and subscribes to all accounts.</summary>
    public bool TestConnection(CancellationToken token, out string error)
    {
        error = null;
        var settings = environment.Settings;
        if (string.IsNullOrEmpty(settings.WSEndpoint) || string.IsNullOrEmpty(settings.RESTEndpoint))
        {
            error = "The server address is not set";
            return false;
        }

        // The part's own socket: protobuf envelopes over WebSocket4Net, a heartbeat every 20 s once open.
        socket = new LorneRixClient.T4WebsocketClient(settings.WSEndpoint);
        socket.MessageReceived += OnMessage;
        socket.ConnectionClosed = _ => NeedToDisconnect = true;
        if (!socket.Connect(token, out error))
        {
            error ??= "The server did not open the connection";
            return false;
        }

        var loginResponse = Request("login", new LoginRequest
        {
            Firm = prefix,
            Username = username,
            Password = password,
            AppName = LorneRixClient.ConnectionSettings.ClientName,
            AppLicense = settings.License ?? string.Empty
        }, token, out error)?.LoginResponse;
        if (loginResponse is null)
            return false;
        if (loginResponse.Result != (int)T4Proto.V1.Common.LoginResult.Success)
        {
            error = string.IsNullOrEmpty(loginResponse.ErrorMessage) ? "Login failed" : loginResponse.ErrorMessage;
            return false;
        }
        userId = loginResponse.UserId;

        var requestId = Guid.NewGuid().ToString("N");
        var authToken = Request(requestId, new AuthenticationTokenRequest { RequestId = requestId }, token, out error)?.AuthenticationToken;
        if (authToken is null)
            return false;
        if (string.IsNullOrEmpty(authToken.Token))
        {
            error = string.IsNullOrEmpty(authToken.FailMessage) ? "No authentication token" : authToken.FailMessage;
            return false;
        }

        http = new HttpClient { BaseAddress = new Uri(settings.RESTEndpoint.TrimEnd('/') + "/"), Timeout = TimeSpan.FromSeconds(TimeoutSeconds) };
        http.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", authToken.Token);

        return Send(new AccountSubscribe { Subscribe = 1, SubscribeAllAccounts = true }, out error);
    }

    /// <summary>Closes the socket and stops the heartbeat.</summary>
    public void Close()
    {
        try
        {
            socket?.Disconnect();
        }
        catch (Exception) { }
    }

    private ServerMessage Request(string key, IMessage message, CancellationToken token, out string error)
    {
        var tcs = new TaskCompletionSource<ServerMessage>(TaskCreationOptions.RunContinuationsAsynchronously);
        pending[key] = tcs;
        try
        {
            if (!Send(message, out error))
                return null;
            if (!tcs.Task.Wait(TimeSpan.FromSeconds(TimeoutSeconds), token))
            {
                error = "No response from the server";
                return null;
            }
            return tcs.Task.Result;
        }
        catch (OperationCanceledException)
        {
            error = "Cancelled";
            return null;
        }
        finally
        {
            pending.TryRemove(key, out _);
        }
    }

    private bool Send(IMessage message, out string error)
    {
        if (socket is null || socket.State != WebSocket4Net.WebSocketState.Open)
        {
            error = "Not connected";
            return false;
        }
        try
        {
            return socket.Send(message, out error);
        }
        catch (Exception ex)
        {
            error = ex.Message;
            return false;
        }
    }

    private void OnMessage(ServerMessage message)
    {
        try { Dispatch(message); }
        catch (Exception ex) { Core.Instance.Loggers.Log(ex); }
    }

    private void Dispatch(ServerMessage message)
    {
        switch (message.PayloadCase)
        {
            case ServerMessage.PayloadOneofCase.LoginResponse:
                Complete("login", message);
                break;
            case ServerMessage.PayloadOneofCase.AuthenticationToken:
                Complete(message.AuthenticationToken.RequestId, message);
                break;
            case ServerMessage.PayloadOneofCase.AccountDetails:
                {
                    if (!AccountsProvider.TryGet(message.AccountDetails.AccountId, out var account))
                        AccountsProvider.Add(message.AccountDetails.AccountId, account = new ValvatixAccountSummary());
                    account.Update(message.AccountDetails);
                    accountHandlers?.Invoke(account);
                    break;
                }
            case ServerMessage.PayloadOneofCase.AccountUpdate:
                {
                    if (!AccountsProvider.TryGet(message.AccountUpdate.AccountId, out var account))
                        AccountsProvider.Add(message.AccountUpdate.AccountId, account = new ValvatixAccountSummary());
                    account.Update(message.AccountUpdate);
                    accountHandlers?.Invoke(account);
                    break;
                }
            case ServerMessage.PayloadOneofCase.AccountProfit:
                {
                    if (AccountsProvider.TryGet(message.AccountProfit.AccountId, out var account))
                    {
                        account.Update(message.AccountProfit);
                        accountHandlers?.Invoke(account);
                    }
                    break;
                }
            case ServerMessage.PayloadOneofCase.AccountPosition:
                OnAccountPosition(message.AccountPosition);
                break;
            case ServerMessage.PayloadOneofCase.AccountPositionProfit:
                OnAccountPositionProfit(message.AccountPositionProfit);
                break;
            case ServerMessage.PayloadOneofCase.OrderUpdateMulti:
                foreach (var update in message.OrderUpdateMulti.Updates)
                    OnOrderUpdate(update);
                foreach (var status in message.OrderUpdateMulti.Statuses)
                    OnOrderStatus(status);
                foreach (var trade in message.OrderUpdateMulti.Trades)
                    OnOrderTrade(trade);
                break;
            case ServerMessage.PayloadOneofCase.MarketDepth:
                OnMarketDepth(message.MarketDepth);
                break;
            case ServerMessage.PayloadOneofCase.MarketDepthTrade:
                OnMarketDepthTrade(message.MarketDepthTrade);
                break;
            case ServerMessage.PayloadOneofCase.MarketHighLow:
                OnMarketHighLow(message.MarketHighLow);
                break;
        }
    }

    private void Complete(string key, ServerMessage message)
    {
        if (key is not null && pending.TryGetValue(key, out var tcs))
            tcs.TrySetResult(message);
    }

    #endregion

    #region Accounts, positions, orders

    private void OnAccountPosition(AccountPosition position)
    {
        var positionId = ValvatixPosition.GetPositionId(position.AccountId, ValvatixSymbol.CreateID(position.ExchangeId, position.ContractId, position.MarketId));
        if (!PositionsProvider.TryGet(positionId, out var item))
            PositionsProvider.Add(positionId, item = new ValvatixPosition());
        item.WriteFromPosition(position);
        positionHandlers?.Invoke(item);
    }

    private void OnAccountPositionProfit(AccountPositionProfit profit)
    {
        var positionId = ValvatixPosition.GetPositionId(profit.AccountId, ValvatixSymbol.CreateID(profit.ExchangeId, profit.ContractId, profit.MarketId));
        if (!PositionsProvider.TryGet(positionId, out var item))
            return;
        // The vendor's CalculatePnL reads the position's P/L from the store.
        item.WriteFromProfit(profit);
    }

    // An order's first report is a full update; its later status changes and fills are written into the stored order.
    private void OnOrderUpdate(OrderUpdate update)
    {
        if (!OrdersProvider.TryGet(update.UniqueId, out var order))
            OrdersProvider.Add(update.UniqueId, order = new ValvatixOrderResponse());
        order.WriteFromUpdate(update);
        orderHandlers?.Invoke(order);
    }

    private void OnOrderStatus(OrderUpdateStatus status)
    {
        if (!OrdersProvider.TryGet(status.UniqueId, out var order))
            return;
        order.WriteFromUpdate(status);
        orderHandlers?.Invoke(order);
    }

    private void OnOrderTrade(OrderUpdateTrade trade)
    {
        if (!OrdersProvider.TryGet(trade.UniqueId, out var order))
            return;
        order.WriteFromUpdate(trade);
        orderHandlers?.Invoke(order);
        tradeHandlers?.Invoke(new ValvatixTrade(order) { Quantity = trade.Volume, PNL = trade.HasPnl ? trade.Pnl : null });
    }

    public bool PlaceOrder(ValvatixSymbol symbol, string accountId, out string error, params OrderSubmit.Types.Order[] orders)
    {
        var submit = new OrderSubmit { UserId = userId ?? string.Empty, AccountId = accountId ?? string.Empty, ExchangeId = symbol.ExchangeID, ContractId = symbol.ContractID, MarketId = symbol.MarketID };
        submit.Orders.AddRange(orders);
        return Send(submit, out error);
    }

    public bool PlaceOrder(ValvatixSymbol symbol, string accountId, OrderRevise.Types.Revise revise, out string error)
    {
        var message = new OrderRevise { UserId = userId ?? string.Empty, AccountId = accountId ?? string.Empty, ExchangeId = symbol.ExchangeID, ContractId = symbol.ContractID, MarketId = symbol.MarketID };
        message.Revisions.Add(revise);
        return Send(message, out error);
    }

    public bool CancelOrder(ValvatixSymbol symbol, string accountId, OrderPull.Types.Pull pull, out string error)
    {
        var message = new OrderPull { UserId = userId ?? string.Empty, AccountId = accountId ?? string.Empty, ExchangeId = symbol.ExchangeID, ContractId = symbol.ContractID, MarketId = symbol.MarketID };
        message.Pulls.Add(pull);
        return Send(message, out error);
    }

    #endregion

    #region Market data

    public void Subscribe(ValvatixSymbol symbol, SubscribeQuoteType type)
    {
        symbolsByMarketId[symbol.MarketID] = symbol;
        var subscription = subscriptions.GetOrAdd(symbol.MarketID, _ => new LorneRixClient.SymbolSubscription(symbol));
        bool changed;
        lock (subscription)
        {
            changed = !subscription.SubscribedQuoteTypes.Contains(type);
            if (changed)
                subscription.SubscribedQuoteTypes.Add(type);
        }
        if (changed)
            Send(new MarketDepthSubscribe
            {
                ExchangeId = symbol.ExchangeID,
                ContractId = symbol.ContractID,
                MarketId = symbol.MarketID,
                Buffer = (int)T4Proto.V1.Common.DepthBuffer.Smart,
                DepthLevels = (int)(subscription.SubscribedQuoteTypes.Contains(SubscribeQuoteType.Level2) ? T4Proto.V1.Common.DepthLevels.Normal : T4Proto.V1.Common.DepthLevels.BestOnly)
            }, out _);
    }

    public void Unsubscribe(ValvatixSymbol symbol)
    {
        if (!subscriptions.TryRemove(symbol.MarketID, out _))
            return;
        booksSent.TryRemove(symbol.MarketID, out _);
        Send(new MarketDepthSubscribe
        {
            ExchangeId = symbol.ExchangeID,
            ContractId = symbol.ContractID,
            MarketId = symbol.MarketID,
            Buffer = (int)T4Proto.V1.Common.DepthBuffer.NoSubscription,
            DepthLevels = (int)T4Proto.V1.Common.DepthLevels.Undefined
        }, out _);
    }

    /// <summary>Market data reaches the handlers only between these two calls.</summary>
    public void OnMarketDataNoChange() => marketDataOn = true;

    public void StopMarketDataNoChange() => marketDataOn = false;

    private bool TryGetSubscription(string marketId, out LorneRixClient.SymbolSubscription subscription)
    {
        subscription = null;
        return marketDataOn && marketId is not null && subscriptions.TryGetValue(marketId, out subscription);
    }

    private void OnMarketDepth(MarketDepth depth)
    {
        if (!TryGetSubscription(depth.MarketId, out var subscription))
            return;

        var time = ValvatixTimeUtil.ProtobufTimestampToUTC(depth.Time);
        // The subscription keeps the last quote: a book with one side only changes that side of it.
        if (subscription.SubscribedQuoteTypes.Contains(SubscribeQuoteType.Quote) && (depth.Bids.Count > 0 || depth.Offers.Count > 0)
            && subscription.TryUpdateQuote(
                depth.Offers.Count > 0 ? ValvatixConverters.ToPrice(depth.Offers[0].Price) : null, depth.Offers.Count > 0 ? depth.Offers[0].Volume : null,
                depth.Bids.Count > 0 ? ValvatixConverters.ToPrice(depth.Bids[0].Price) : null, depth.Bids.Count > 0 ? depth.Bids[0].Volume : null,
                time, out var quote))
        {
            quoteHandlers?.Invoke(subscription.Symbol, quote);
        }

        if (subscription.SubscribedQuoteTypes.Contains(SubscribeQuoteType.Level2))
        {
            // The first book after subscribing is the whole book; later ones carry changed lines.
            if (booksSent.TryAdd(depth.MarketId, 0))
            {
                domHandlers?.Invoke(subscription.Symbol, depth);
            }
            else
            {
                level2Handlers?.Invoke(subscription.Symbol, depth);
            }
        }
    }

    private void OnMarketDepthTrade(MarketDepthTrade trade)
    {
        if (!TryGetSubscription(trade.MarketId, out var subscription) || !subscription.SubscribedQuoteTypes.Contains(SubscribeQuoteType.Last))
            return;
        lastHandlers?.Invoke(subscription.Symbol, trade, ValvatixTimeUtil.ProtobufTimestampToUTC(trade.Time));
    }

    private void OnMarketHighLow(MarketHighLow highLow)
    {
        if (!TryGetSubscription(highLow.MarketId, out var subscription))
            return;
        sessionHandlers?.Invoke(subscription.Symbol, new MarketDataSessionStanding
        {
            Open = ValvatixConverters.ToPrice(highLow.OpenPrice),
            High = ValvatixConverters.ToPrice(highLow.HighPrice),
            Low = ValvatixConverters.ToPrice(highLow.LowPrice)
        }, ValvatixTimeUtil.ProtobufTimestampToUTC(highLow.Time));
    }

    #endregion

    #region Handlers

    public void Subscribe(Action<ValvatixAccountSummary> handler) => accountHandlers += handler;
    public void Unsubscribe(Action<ValvatixAccountSummary> handler) => accountHandlers -= handler;
    public void Subscribe(Action<ValvatixPosition> handler) => positionHandlers += handler;
    public void Unsubscribe(Action<ValvatixPosition> handler) => positionHandlers -= handler;
    public void Subscribe(Action<ValvatixOrderResponse> handler) => orderHandlers += handler;
    public void Unsubscribe(Action<ValvatixOrderResponse> handler) => orderHandlers -= handler;
    public void Subscribe(Action<ValvatixTrade> handler) => tradeHandlers += handler;
    public void Unsubscribe(Action<ValvatixTrade> handler) => tradeHandlers -= handler;
    public void Subscribe(ValvatixLevel2Handler handler) => level2Handlers += handler;
    public void Unsubscribe(ValvatixLevel2Handler handler) => level2Handlers -= handler;
    public void Subscribe(ValvatixDomHandler handler) => domHandlers += handler;
    public void Unsubscribe(ValvatixDomHandler handler) => domHandlers -= handler;
    public void Subscribe(Action<ValvatixSymbol, MarketDepthTrade, DateTime> handler) => lastHandlers += handler;
    public void Unsubscribe(Action<ValvatixSymbol, MarketDepthTrade, DateTime> handler) => lastHandlers -= handler;
    public void Subscribe(Action<ValvatixSymbol, MarketDataPriceLevel> handler) => quoteHandlers += handler;
    public void Unsubscribe(Action<ValvatixSymbol, MarketDataPriceLevel> handler) => quoteHandlers -= handler;
    public void Subscribe(Action<ValvatixSymbol, MarketDataSessionStanding, DateTime> handler) => sessionHandlers += handler;
    public void Unsubscribe(Action<ValvatixSymbol, MarketDataSessionStanding, DateTime> handler) => sessionHandlers -= handler;

    #endregion

    #region REST

    private T Get<T>(string pathAndQuery, CancellationToken token, out string error) where T : class
    {
        error = null;
        if (http is null)
        {
            error = "Not connected";
            return null;
        }
        try
        {
            using var response = http.GetAsync(pathAndQuery, token).GetAwaiter().GetResult();
            var body = response.Content.ReadAsStringAsync(token).GetAwaiter().GetResult();
            if (!response.IsSuccessStatusCode)
            {
                error = string.IsNullOrEmpty(body) ? response.ReasonPhrase : body;
                return null;
            }
            return JsonConvert.DeserializeObject<T>(body);
        }
        catch (Exception ex)
        {
            error = ex.Message;
            return null;
        }
    }

    private static string Q(string value) => Uri.EscapeDataString(value ?? string.Empty);

    private static string D(DateTime value) => value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);

    private static string MarketQuery(ValvatixSymbol symbol) => $"exchangeId={Q(symbol.ExchangeID)}&contractId={Q(symbol.ContractID)}&marketId={Q(symbol.MarketID)}";

    public IEnumerable<ValvatixExchange> GetExchanges(CancellationToken token, out string error)
    {
        return Get<ValvatixExchange[]>("markets/exchanges", token, out error) ?? Array.Empty<ValvatixExchange>();
    }

    public IEnumerable<ValvatixSearchSymbol> GetSymbols(string exchangeId, string search, CancellationToken token, out string error) =>
        Get<ValvatixSearchSymbol[]>($"markets/search?exchangeId={Q(exchangeId)}&search={Q(search)}", token, out error) ?? Array.Empty<ValvatixSearchSymbol>();

    public ValvatixSymbol GetSymbol(string exchangeId, string contractId, string marketId, CancellationToken token, out string error)
    {
        var symbol = Get<ValvatixSymbol>($"markets/definition?exchangeId={Q(exchangeId)}&contractId={Q(contractId)}&marketId={Q(marketId)}", token, out error);
        if (symbol?.MarketID is not null)
            symbolsByMarketId[symbol.MarketID] = symbol;
        return symbol;
    }

    /// <summary>Trades of a market between two US Central times.</summary>
    public IEnumerable<HistoricalTradesResponse.Trade> GetTrades(ValvatixSymbol symbol, DateTime fromCst, DateTime toCst, CancellationToken token, out string error)
    {
        var response = Get<HistoricalTradesResponse>($"chart/tradehistory?{MarketQuery(symbol)}&tradeDateStart={D(fromCst)}&tradeDateEnd={D(toCst)}", token, out error);
        if (response is not null && string.IsNullOrEmpty(error) && !string.IsNullOrEmpty(response.requestStatusMessage))
            error = response.requestStatusMessage;
        return response?.trades ?? Array.Empty<HistoricalTradesResponse.Trade>();
    }

    /// <summary>Bars of a market between two US Central times, in the aggregation's period.</summary>
    public IEnumerable<Candle> GetCandles(ValvatixSymbol symbol, DateTime fromCst, DateTime toCst, HistoryAggregation aggregation, CancellationToken token, out string error)
    {
        var period = aggregation.GetPeriod;
        var response = Get<LorneRixClient.ChartResponse>($"chart/barchart?{MarketQuery(symbol)}&barPeriod={period.BasePeriod}&barInterval={period.PeriodMultiplier}&tradeDateStart={D(fromCst)}&tradeDateEnd={D(toCst)}", token, out error);
        return response?.bars;
    }

    #endregion
}
