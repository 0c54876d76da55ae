using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PoloniexVendor.PoloniexAPI.Classes;
using PoloniexVendor.PoloniexAPI.Clients.Core;
using PoloniexVendor.PoloniexAPI.Models;
using PoloniexVendor.PoloniexAPI.Utilities;
using PoloniexVendor.Resources;
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor.PoloniexAPI
{
    /// <summary>
    /// The vendor's client of the exchange: the public REST commands through the part's public client
    /// (낷.PoloniexPublicApiClient), the private ones through its TradingClient (POST /tradingApi), the pairs'
    /// push channels through its PoloniexWebSocketClient, and a push socket of its own for the
    /// signed account channel 1000 (new order "n", order change "o", own trade "t", balance "b").
    /// </summary>
    internal sealed class PoloniexClient
    {
        /// <summary>
        /// Base address of the REST API.
        /// </summary>
        public static string RestUrl = PoloniexAPIUtilities.POLONIEX_URL;

        /// <summary>
        /// Address of the push sockets.
        /// </summary>
        public static string WebSocketUrl
        {
            get => PoloniexWebSocketClient.ConnectUrl;
            set => PoloniexWebSocketClient.ConnectUrl = value;
        }

        private const int AccountChannel = 1000;
        private const int HeartbeatChannel = 1010;

        private readonly string apiKey;
        private readonly string secretKey;
        private readonly TradingClient trading;
        private readonly 낷.PoloniexPublicApiClient publicApi;
        private long nonce = DateTime.UtcNow.Ticks;

        private readonly JsonSerializerSettings jsonSettings = new()
        {
            DateTimeZoneHandling = DateTimeZoneHandling.Utc,
            Culture = CultureInfo.InvariantCulture,
        };

        private readonly ConcurrentDictionary<string, PoloniexTicker> markets = new();
        private readonly ConcurrentDictionary<int, string> pairById = new();
        private readonly PoloniexWebSocketClient market = new();
        private readonly ConcurrentDictionary<long, PoloniexOrder> knownOrders = new();
        private readonly ConcurrentDictionary<long, bool> placedMargin = new();
        private Dictionary<string, PoloniexCurrency> currencies;

        private ClientWebSocket socket;
        private CancellationTokenSource socketStop;
        private readonly SemaphoreSlim sendLock = new(1, 1);
        private volatile bool stopped;

        public PoloniexClient(string apiKey, string secretKey)
        {
            this.apiKey = apiKey;
            this.secretKey = secretKey;
            var http = new HttpClient { BaseAddress = new Uri(RestUrl), Timeout = TimeSpan.FromSeconds(30) };
            trading = new TradingClient(http, apiKey, secretKey ?? string.Empty);
            publicApi = new 낷.PoloniexPublicApiClient(http);
            market.NewLevel1 += quote => OnQuote?.Invoke(quote);
            market.NewOrderBook += book => OnQuoteLevel2?.Invoke(book);
            market.NewTrade += trade => OnLast?.Invoke(new PoloniexLast
            {
                Id = trade.TradeId.ToString(CultureInfo.InvariantCulture),
                Symbol = trade.Symbol,
                Side = trade.Side,
                Price = trade.Price,
                Size = trade.Amount,
                DateTime = trade.Date,
            });
            market.ErrorOccurred += ex => OnError?.Invoke(ex);
            market.Disconnected += () =>
            {
                if (!stopped)
                    _ = Task.Run(ReconnectMarket);
            };
        }

        public event Action<PoloniexQuote> OnQuote;
        public event Action<PoloniexQuoteLevelII> OnQuoteLevel2;
        public event Action<PoloniexLast> OnLast;
        public event Action<PoloniexTick> OnTradeHistoryUpdate;
        public event Action<PoloniexOrder> OnOrderUpdate;
        public event Action<PoloniexOrder> OnOrderClose;
        public event Action<PoloniexPosition> OnMarginPositionUpdate;
        public event Action<PoloniexPosition> OnMarginPositionClose;
        public event Action<PoloniexAccount> OnAccountsChanged;
        public event Action OnConnectSockets;
        public event Action OnDisconnectSockets;
        public event Action<Exception> OnError;

        /// <summary>
        /// The pairs subscribed per subscription type.
        /// </summary>
        public PoloniexSubscriptionCache SubscriptionCache => market.SubscriptionCache;

        /// <summary>
        /// Open margin positions by position id (the pair).
        /// </summary>
        public ConcurrentDictionary<string, PoloniexPosition> PositionsCache { get; } = new();

        /// <summary>
        /// Duration of the last private REST request.
        /// </summary>
        public TimeSpan RoundTripTime => TimeSpan.FromSeconds((double)Interlocked.Read(ref trading.LastRequestTicks) / Stopwatch.Frequency);

        public bool IsConnected => market.IsConnected && (string.IsNullOrEmpty(apiKey) || socket?.State == WebSocketState.Open);

        /// <summary>
        /// Currencies by name, read once from the exchange.
        /// </summary>
        public Dictionary<string, PoloniexCurrency> Currencies => currencies ??= LoadCurrencies().Result;

        /// <summary>
        /// Token of the requests; the vendor later replaces it through PoloniexExtensions.
        /// </summary>
        public void SetCancellationToken(CancellationToken token) => PoloniexExtensions.ConnectionCancellationToken = token;

        #region Public REST

        public async Task<Dictionary<string, PoloniexTicker>> GetMarkets()
        {
            currencies ??= await LoadCurrencies();
            var tickers = await GetTickers();
            foreach (var pair in tickers.ToList())
            {
                var ticker = pair.Value;
                if (ticker.BaseCurrencyName == null || !currencies.TryGetValue(ticker.BaseCurrencyName, out var baseCurrency) ||
                    !currencies.TryGetValue(ticker.QuotingCurrencyName, out var quotingCurrency))
                {
                    // A pair of an unknown currency can't become a symbol.
                    tickers.Remove(pair.Key);
                    continue;
                }

                ticker.BaseCurrency = baseCurrency;
                ticker.QuotingCurrency = quotingCurrency;
                ticker.Description = ticker.PlatformSymbol;
                markets[ticker.PoloniexSymbol] = ticker;
                pairById[ticker.Id] = ticker.PoloniexSymbol;
            }

            return tickers;
        }

        public Task<Dictionary<string, PoloniexTicker>> GetTickers() => publicApi.낿();

        private async Task<Dictionary<string, PoloniexCurrency>> LoadCurrencies() => (await publicApi.낭()).ToDictionary(c => c.Name);

        /// <summary>
        /// Candles of a pair; the period is in seconds, start and end are Unix seconds.
        /// </summary>
        public Task<List<PoloniexCandle>> GetOHLCV(string symbol, int period, int start, int end) => publicApi.낿(symbol, period, start, end);

        /// <summary>
        /// Public trades of a pair between start and end (Unix seconds), newest first.
        /// </summary>
        public async Task<List<PoloniexTick>> GetTradeHistory(string symbol, int start, int end)
        {
            var trades = await publicApi.낿(symbol, start, end);
            foreach (var trade in trades)
            {
                trade.Symbol = symbol;
                if (markets.TryGetValue(symbol, out var ticker))
                    trade.Ticker = ticker;
            }

            return trades;
        }

        #endregion

        #region Private REST

        /// <summary>
        /// The account's own trades of all pairs between start and end (Unix seconds).
        /// </summary>
        public async Task<List<PoloniexTick>> GetTradeHistory(int start, int end)
        {
            var result = new List<PoloniexTick>();
            foreach (var pair in await trading.GetTradeHistory(start, end))
            {
                foreach (var trade in pair.Value)
                {
                    trade.Symbol = pair.Key;
                    if (markets.TryGetValue(pair.Key, out var ticker))
                        trade.Ticker = ticker;
                    result.Add(trade);
                }
            }

            return result.OrderBy(t => t.Date).ToList();
        }

        /// <summary>
        /// Open orders of all pairs (exchange and margin).
        /// </summary>
        public async Task<List<PoloniexOrder>> GetAllOpenOrdersAndMargin()
        {
            var result = new List<PoloniexOrder>();
            foreach (var pair in await trading.GetOpenOrders())
            {
                foreach (var order in pair.Value)
                {
                    order.Symbol = pair.Key;
                    order.Status = order.StartingAmount > order.Amount ? PoloniexOrderStatus.PartiallyFilled : PoloniexOrderStatus.Open;
                    knownOrders[order.OrderId] = order;
                    result.Add(order);
                }
            }

            return result;
        }

        /// <summary>
        /// Open margin positions of all pairs; pairs without a position are left out.
        /// </summary>
        public async Task<List<PoloniexPosition>> GetMarginPositions()
        {
            var result = await ReadPositions();
            foreach (var position in result)
                PositionsCache[position.Symbol] = position;
            return result;
        }

        private async Task<List<PoloniexPosition>> ReadPositions()
        {
            var result = (await trading.GetMarginPositions()).Where(p => p.Amount != 0).ToList();
            foreach (var position in result)
            {
                if (markets.TryGetValue(position.Symbol, out var ticker))
                    position.Ticker = ticker;
            }

            return result;
        }

        /// <summary>
        /// The exchange and margin accounts, with the fee tier and the margin summary.
        /// </summary>
        public async Task<List<PoloniexAccount>> GetAccounts()
        {
            var fee = await trading.GetFeeInfo();
            var summary = await trading.GetMarginAccountSummary();

            var exchange = new PoloniexAccount(PoloniexAccountType.Spot) { Name = PoloniexResources.Exchange, FeeInfo = fee };
            var margin = new PoloniexAccount(PoloniexAccountType.Margin) { Name = PoloniexResources.Margin, FeeInfo = fee, MarginSummary = summary };
            return new List<PoloniexAccount> { exchange, margin };
        }

        /// <summary>
        /// Balances by currency: available, on orders and the value in bitcoin.
        /// </summary>
        public Task<Dictionary<string, 낷.CurrencyBalance>> GetBalances() => trading.GetCompleteBalances();

        /// <summary>
        /// Deposits and withdrawals between start and end (Unix seconds).
        /// </summary>
        public async Task<List<낷.DepositWithdrawal>> GetDepositsWithdrawals(int start, int end)
        {
            var response = await trading.GetDepositsWithdrawals(start, end);
            var result = new List<낷.DepositWithdrawal>();
            foreach (var (key, type) in new[] { ("deposits", PoloniexTransferType.Deposit), ("withdrawals", PoloniexTransferType.Withdrawal) })
            {
                if (!response.TryGetValue(key, out var items))
                    continue;
                foreach (var item in items)
                {
                    item.Type = type;
                    result.Add(item);
                }
            }

            return result.OrderBy(x => x.DateTime).ToList();
        }

        /// <summary>
        /// Sends an order command through the trading client: buy/sell (exchange), marginBuy/marginSell,
        /// moveOrder, cancelOrder or closeMarginPosition. An exchange refusal comes back as an unsuccessful result.
        /// </summary>
        public async Task<PoloniexResponse> PlaceOrder(PoloniexOrderRequest order)
        {
            var result = order.PoloniexOrderType switch
            {
                PoloniexOrderType.ExchangeBUY => await trading.Buy(order.Symbol, order.Price, order.Amount, order.TimeInForce),
                PoloniexOrderType.ExchangeSELL => await trading.Sell(order.Symbol, order.Price, order.Amount, order.TimeInForce),
                PoloniexOrderType.BuyMargin => await trading.MarginBuy(order.Symbol, order.Price, order.Amount),
                PoloniexOrderType.SellMargin => await trading.MarginSell(order.Symbol, order.Price, order.Amount),
                PoloniexOrderType.ModifyOrder => await trading.MoveOrder(order.OrderId, order.Price, order.Amount, order.TimeInForce),
                PoloniexOrderType.CancelOrder => await trading.CancelOrder(order.OrderId),
                PoloniexOrderType.ClosePosition => await trading.CloseMarginPosition(order.Symbol),
                _ => PoloniexResponse.FromError($"Unsupported order type {order.PoloniexOrderType}"),
            };

            if (result.Success && result.OrderId is long orderNumber)
            {
                placedMargin[orderNumber] = order.PoloniexOrderType is PoloniexOrderType.BuyMargin or PoloniexOrderType.SellMargin
                    || (order.PoloniexOrderType == PoloniexOrderType.ModifyOrder && placedMargin.TryGetValue(order.OrderId, out var wasMargin) && wasMargin);
            }

            return result;
        }

        /// <summary>
        /// The state of one order.
        /// </summary>
        public async Task<PoloniexOrder> GetOrderStatusById(long orderId)
        {
            var response = await trading.GetOrderStatus(orderId);
            var result = response["result"] as JObject;
            if (response.Value<int?>("success") != 1 || result == null || result[orderId.ToString(CultureInfo.InvariantCulture)] is not JObject json)
                throw new PoloniexApiException(result?.Value<string>("error") ?? $"Order {orderId} status is not available");

            var order = json.ToObject<PoloniexOrder>(Serializer);
            order.OrderId = orderId;
            order.Symbol = json.Value<string>("currencyPair");
            order.Status = json.Value<string>("status") switch
            {
                "Open" => PoloniexOrderStatus.Open,
                "Partially filled" => PoloniexOrderStatus.PartiallyFilled,
                "Filled" => PoloniexOrderStatus.Filled,
                "Canceled" or "Cancelled" => PoloniexOrderStatus.Canceled,
                _ => PoloniexOrderStatus.New,
            };
            return order;
        }

        #endregion

        #region Push socket

        /// <summary>
        /// Opens the pairs' push socket and, with keys, the account socket signed in to the account channel.
        /// </summary>
        public void Connect()
        {
            stopped = false;
            ConnectMarket();
            OpenSocket().GetAwaiter().GetResult();
        }

        public void Disconnect()
        {
            stopped = true;
            market.Disconnect();
            socketStop?.Cancel();
            try
            {
                if (socket?.State == WebSocketState.Open)
                    socket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None).Wait(2000);
            }
            catch
            {
                // the socket is gone already
            }

            socket?.Dispose();
            socket = null;
        }

        public void Subscribe(PoloniexTicker ticker, PoloniexSubscribeType type)
        {
            markets.TryAdd(ticker.PoloniexSymbol, ticker);
            pairById.TryAdd(ticker.Id, ticker.PoloniexSymbol);
            market.Subscribe(ticker, type);
        }

        public void Unsubscribe(PoloniexTicker ticker, PoloniexSubscribeType type) => market.Unsubscribe(ticker, type);

        /// <summary>
        /// Best bid and ask of a pair whose book is held.
        /// </summary>
        public bool TryGetQuoteLevel2(PoloniexTicker ticker, out PoloniexQuote quote) => market.TryGetLastLevel1(ticker, out quote) && quote != null;

        /// <summary>
        /// Opens the pairs' socket and waits until it is open.
        /// </summary>
        private void ConnectMarket()
        {
            using var done = new ManualResetEventSlim();
            Action opened = done.Set;
            Exception error = null;
            Action<Exception> failed = ex =>
            {
                error = ex;
                done.Set();
            };
            market.Connected += opened;
            market.ErrorOccurred += failed;
            try
            {
                market.Connect();
                done.Wait(TimeSpan.FromSeconds(30));
            }
            finally
            {
                market.Connected -= opened;
                market.ErrorOccurred -= failed;
            }

            if (!market.IsConnected)
                throw new PoloniexApiException("The push socket did not open: " + error?.Message);
        }

        /// <summary>
        /// The pairs' socket went away without Disconnect: open it again and subscribe the pairs again.
        /// </summary>
        private async Task ReconnectMarket()
        {
            OnDisconnectSockets?.Invoke();
            var subscriptions = SubscriptionCache.CacheTickerByType.ToDictionary(p => p.Key, p => p.Value.ToList());
            while (!stopped)
            {
                try
                {
                    await Task.Delay(1000);
                    if (stopped)
                        return;
                    market.Disconnect();
                    ConnectMarket();
                    foreach (var pair in subscriptions)
                        foreach (var ticker in pair.Value)
                            market.Subscribe(ticker, pair.Key);
                    OnConnectSockets?.Invoke();
                    return;
                }
                catch (Exception ex)
                {
                    OnError?.Invoke(ex);
                }
            }
        }

        private async Task OpenSocket()
        {
            if (string.IsNullOrEmpty(apiKey))
            {
                OnConnectSockets?.Invoke();
                return;
            }

            socketStop = new CancellationTokenSource();
            var ws = new ClientWebSocket();
            await ws.ConnectAsync(new Uri(WebSocketUrl), socketStop.Token);
            socket = ws;

            var payload = "nonce=" + NextNonce();
            Send(new JObject
            {
                ["command"] = "subscribe",
                ["channel"] = AccountChannel,
                ["key"] = apiKey,
                ["payload"] = payload,
                ["sign"] = Sign(payload),
            });

            var stop = socketStop;
            _ = Task.Run(() => ReceiveLoop(ws, stop));
            OnConnectSockets?.Invoke();
        }

        private void Send(JObject command)
        {
            var ws = socket;
            if (ws == null || ws.State != WebSocketState.Open)
                return;
            sendLock.Wait();
            try
            {
                ws.SendAsync(Encoding.UTF8.GetBytes(command.ToString(Formatting.None)), WebSocketMessageType.Text, true, CancellationToken.None).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                OnError?.Invoke(ex);
            }
            finally
            {
                sendLock.Release();
            }
        }

        private async Task ReceiveLoop(ClientWebSocket ws, CancellationTokenSource stop)
        {
            var buffer = new byte[64 * 1024];
            var message = new System.IO.MemoryStream();
            try
            {
                while (ws.State == WebSocketState.Open && !stop.IsCancellationRequested)
                {
                    var received = await ws.ReceiveAsync(buffer, stop.Token);
                    if (received.MessageType == WebSocketMessageType.Close)
                        break;
                    message.Write(buffer, 0, received.Count);
                    if (!received.EndOfMessage)
                        continue;
                    var text = Encoding.UTF8.GetString(message.ToArray());
                    message.SetLength(0);
                    try
                    {
                        await ProcessMessage(text);
                    }
                    catch (Exception ex)
                    {
                        OnError?.Invoke(ex);
                    }
                }
            }
            catch (Exception ex) when (!stop.IsCancellationRequested)
            {
                OnError?.Invoke(ex);
            }
            catch
            {
                // stopped by Disconnect
            }

            if (stopped || stop.IsCancellationRequested)
                return;

            OnDisconnectSockets?.Invoke();
            // The socket went away without Disconnect: open it again.
            while (!stopped)
            {
                try
                {
                    await Task.Delay(1000);
                    if (!stopped)
                        await OpenSocket();
                    return;
                }
                catch (Exception ex)
                {
                    OnError?.Invoke(ex);
                }
            }
        }

        private async Task ProcessMessage(string text)
        {
            if (JToken.Parse(text) is not JArray message || message.Count == 0)
                return;

            var channel = message[0].Value<int>();
            if (channel == HeartbeatChannel || message.Count < 3 || message[2] is not JArray updates)
                return;

            if (channel != AccountChannel)
                return;
            foreach (var update in updates.OfType<JArray>())
                await ProcessAccountUpdate(update);
        }

        private async Task ProcessAccountUpdate(JArray update)
        {
            switch (update[0].Value<string>())
            {
                case "n":
                {
                    var orderId = update[2].Value<long>();
                    pairById.TryGetValue(update[1].Value<int>(), out var symbol);
                    var order = new PoloniexOrder
                    {
                        OrderId = orderId,
                        Symbol = symbol,
                        Side = update[3].Value<int>() == 1 ? PoloniexOrderSide.Buy : PoloniexOrderSide.Sell,
                        Price = update[4].Value<double>(),
                        Amount = update[5].Value<double>(),
                        Date = ParseDate(update[6].Value<string>()),
                        StartingAmount = update.Count > 7 ? update[7].Value<double>() : update[5].Value<double>(),
                        Margin = placedMargin.TryGetValue(orderId, out var margin) && margin,
                        Status = PoloniexOrderStatus.Open,
                    };
                    knownOrders[orderId] = order;
                    OnOrderUpdate?.Invoke(order);
                    break;
                }
                case "o":
                {
                    var orderId = update[1].Value<long>();
                    if (!knownOrders.TryGetValue(orderId, out var order))
                        return;
                    var left = update[2].Value<double>();
                    if (left > 0)
                    {
                        order.Amount = left;
                        order.Status = PoloniexOrderStatus.PartiallyFilled;
                        OnOrderUpdate?.Invoke(order);
                        return;
                    }

                    var canceled = update.Count > 3 && update[3].Value<string>() == "c";
                    order.Status = canceled ? PoloniexOrderStatus.Canceled : PoloniexOrderStatus.Filled;
                    if (!canceled && order.StartingAmount > 0)
                        order.Amount = order.StartingAmount;
                    OnOrderClose?.Invoke(order);
                    break;
                }
                case "t":
                {
                    var orderId = update[6].Value<long>();
                    knownOrders.TryGetValue(orderId, out var order);
                    var price = update[2].Value<double>();
                    var amount = update[3].Value<double>();
                    var trade = new PoloniexTick
                    {
                        TradeId = update[1].Value<long>(),
                        GlobalTradeId = update[1].Value<long>(),
                        OrderId = orderId,
                        Price = price,
                        Amount = amount,
                        Fee = update[4].Value<double>(),
                        Category = update[5].Value<int>() == 2 ? PoloniexOrderCategory.MarginTrade : PoloniexOrderCategory.Exchange,
                        Date = ParseDate(update[8].Value<string>()),
                        Total = update.Count > 10 ? update[10].Value<double>() : price * amount,
                        Symbol = order?.Symbol,
                        Side = order?.Side ?? PoloniexOrderSide.None,
                    };
                    if (trade.Symbol != null && markets.TryGetValue(trade.Symbol, out var ticker))
                        trade.Ticker = ticker;
                    OnTradeHistoryUpdate?.Invoke(trade);

                    if (trade.Category == PoloniexOrderCategory.MarginTrade && trade.Symbol != null)
                        await RefreshPosition(trade.Symbol);
                    break;
                }
                case "b":
                {
                    var wallet = update[2].Value<string>() == "m" ? PoloniexAccountType.Margin : PoloniexAccountType.Spot;
                    foreach (var account in (await GetAccounts()).Where(a => a.Type == wallet))
                        OnAccountsChanged?.Invoke(account);
                    // The exchange wallet's balances: the vendor reads them again on the sockets' connect event (its
                    // OnConnectSockets, which pushes the balances that changed), its one refresh of them.
                    if (wallet == PoloniexAccountType.Spot)
                        OnConnectSockets?.Invoke();
                    break;
                }
            }
        }

        /// <summary>
        /// Reads the margin position of a pair after an own margin trade and reports it.
        /// </summary>
        private async Task RefreshPosition(string symbol)
        {
            var position = (await ReadPositions()).FirstOrDefault(p => p.Symbol == symbol);
            if (position != null)
            {
                PositionsCache[symbol] = position;
                OnMarginPositionUpdate?.Invoke(position);
            }
            else if (PositionsCache.TryRemove(symbol, out var closed))
            {
                OnMarginPositionClose?.Invoke(closed);
            }
        }

        #endregion

        #region Requests

        private JsonSerializer Serializer => JsonSerializer.Create(jsonSettings);

        private string NextNonce() => Interlocked.Increment(ref nonce).ToString(CultureInfo.InvariantCulture);

        private string Sign(string text) =>
            Convert.ToHexString(HMACSHA512.HashData(Encoding.UTF8.GetBytes(secretKey ?? string.Empty), Encoding.UTF8.GetBytes(text))).ToLowerInvariant();

        private static DateTime ParseDate(string text) =>
            DateTime.SpecifyKind(DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal), DateTimeKind.Utc);

        #endregion
    }

    /// <summary>
    /// An error the exchange answered.
    /// </summary>
    internal sealed class PoloniexApiException : Exception
    {
        public PoloniexApiException(string message)
            : base(message)
        {
        }
    }
}
