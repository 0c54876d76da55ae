// Stand-in for the SoldeZa exchange server (see SoldeZaExchangeServer.cs): the routes 010's vendor calls besides
// login and order booking, under the same base path.
//   GET    /assets                            -> the assets added to it.
//   GET    /marketdata/latest                 -> latestPrices: per pair the last trade and the best bid/ask (the last
//                                                published tick's, else those of the open orders); 24hInfo: high,
//                                                low, volume and change (delta) of the pair's trades of the last day.
//   GET    /marketdata/{pair}/candles?timeframe&from&to -> candleHistory: one bar per timeframe milliseconds of
//                                                [from, to) made of its trades (no trades: no volume at the last
//                                                price before), oldest first.
//   GET    /marketdata/{pair}/trades?from     -> tickHistory: the trades since from, oldest first.
//   GET    /trading/orders/open               -> the user's open orders (Bearer token and X-Device-ID as for orders).
//   DELETE /trading/orders/{orderId}          -> closes the user's open order; 404 where it has none of that id.
// PublishTick sends a {"tick":..} message to every open stream, after filling the open orders the new prices cross.
using System.Collections.Concurrent;
using System.Net.WebSockets;
using System.Text;
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SoldeZaServer
{
    public sealed partial class SoldeZaExchangeServer
    {
        private readonly ConcurrentDictionary<WebSocket, SemaphoreSlim> streams = new ConcurrentDictionary<WebSocket, SemaphoreSlim>();
        private readonly ConcurrentDictionary<WebSocket, string> streamOwners = new ConcurrentDictionary<WebSocket, string>();
        private readonly List<JObject> assets = new List<JObject>();
        private readonly List<string> pairs = new List<string>();
        private readonly List<JObject> trades = new List<JObject>();
        private readonly ConcurrentDictionary<string, (double Bid, double Ask)> publishedQuotes = new ConcurrentDictionary<string, (double, double)>();
        private long nextSequence;

        /// <summary>Open streams (WebSocket connections) of the server.</summary>
        public int OpenStreams => streams.Count;

        public void AddAsset(string symbol, string name, int digits, bool canMarket = true)
        {
            lock (assets)
                assets.Add(new JObject { ["symbol"] = symbol, ["name"] = name, ["digits"] = digits, ["canMarket"] = canMarket });
        }

        /// <summary>A pair the market data lists (product + 3-letter quote currency, e.g. BTCEUR).</summary>
        public void AddPair(string pair)
        {
            lock (pairs)
                pairs.Add(pair);
        }

        /// <summary>A trade of the pair at that time; returns its sequence number.</summary>
        public long AddTrade(string pair, double price, double quantity, DateTime time)
        {
            lock (trades)
            {
                trades.Add(new JObject
                {
                    ["pair"] = pair,
                    ["timestamp"] = new DateTimeOffset(time).ToUnixTimeMilliseconds(),
                    ["price"] = price,
                    ["qty"] = quantity,
                    ["seqNumber"] = ++nextSequence
                });
                return nextSequence;
            }
        }

        /// <summary>New best prices of the pair, sent to every open stream; returns how many got them.</summary>
        public int PublishTick(string pair, double bid, double ask)
        {
            publishedQuotes[pair] = (bid, ask);
            JObject[] open;
            lock (orders)
                open = orders.Where(o => o["closedTime"] == null).ToArray();
            foreach (var order in open)
                TryFill(order);
            return Send(new JObject { ["tick"] = LatestTick(pair) }, null);
        }

        /// <summary>
        /// Fills the open order against its pair's quotes where it is a market order or its limit price crosses them
        /// (a buy at the ask, a sell at the bid), as one fill of its whole quantity: the trade is the pair's, and the
        /// closed order goes to its owner's streams.
        /// </summary>
        private void TryFill(JObject order)
        {
            var buying = (string)order["buyingCurrency"];
            var selling = (string)order["sellingCurrency"];
            bool isBuy;
            lock (pairs)
                isBuy = pairs.Contains(buying + selling);
            var pair = isBuy ? buying + selling : selling + buying;
            var quote = LatestTick(pair)[isBuy ? "ask" : "bid"];
            if (quote == null)
                return;
            var price = (double)quote;
            var buyingQty = (double)order["buyingQty"];
            var sellingQty = (double)order["sellingQty"];
            var quantity = isBuy ? buyingQty : sellingQty;
            if ((string)order["type"] != "market" && (isBuy ? sellingQty / buyingQty < price : buyingQty / sellingQty > price))
                return;

            var now = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            lock (orders)
            {
                if (order["closedTime"] != null)
                    return;
                order["boughtQty"] = isBuy ? quantity : quantity * price;
                order["soldQty"] = isBuy ? quantity * price : quantity;
                order["closedQty"] = quantity;
                order["closedTime"] = now;
            }
            var sequence = AddTrade(pair, price, quantity, DateTimeOffset.FromUnixTimeMilliseconds(now).UtcDateTime);
            lock (orders)
                ((JArray)order["fills"]).Add(new JObject { ["seqNumber"] = sequence, ["timestamp"] = now, ["qty"] = quantity, ["price"] = price, ["side"] = isBuy ? "buy" : "sell" });
            Send(new JObject { ["orderStatus"] = WithoutOwner(order) }, (string)order["owner"]);
        }

        /// <summary>Sends the message to every open stream, or to the user's streams only; returns how many got it.</summary>
        private int Send(JObject message, string user)
        {
            var text = message.ToString(Formatting.None);
            var sent = 0;
            foreach (var (socket, gate) in streams.ToArray())
            {
                if (user != null && (!streamOwners.TryGetValue(socket, out var owner) || owner != user))
                    continue;
                gate.Wait();
                try
                {
                    if (socket.State != WebSocketState.Open)
                        continue;
                    socket.SendAsync(Encoding.UTF8.GetBytes(text), WebSocketMessageType.Text, true, CancellationToken.None).GetAwaiter().GetResult();
                    sent++;
                }
                catch (WebSocketException)
                {
                }
                finally
                {
                    gate.Release();
                }
            }
            return sent;
        }

        private void MapMarketAndAccount()
        {
            app.MapGet(BasePath + "/assets", context =>
            {
                lock (assets)
                    return WriteJsonAsync(context, 200, new JArray(assets.Select(a => a.DeepClone())));
            });
            app.MapGet(BasePath + "/marketdata/latest", LatestAsync);
            app.MapGet(BasePath + "/marketdata/{pair}/candles", CandlesAsync);
            app.MapGet(BasePath + "/marketdata/{pair}/trades", TradesAsync);
            app.MapGet(BasePath + "/trading/orders/open", OpenOrdersAsync);
            app.MapDelete(BasePath + "/trading/orders/{orderId}", CancelOrderAsync);
        }

        private Task LatestAsync(HttpContext context)
        {
            string[] listed;
            lock (pairs)
                listed = pairs.ToArray();

            var dayAgo = DateTimeOffset.UtcNow.AddDays(-1).ToUnixTimeMilliseconds();
            var dailyInfo = new JArray();
            foreach (var pair in listed)
            {
                var day = PairTrades(pair).Where(t => (long)t["timestamp"] >= dayAgo).ToArray();
                var info = new JObject { ["pair"] = pair, ["high"] = 0.0, ["low"] = 0.0, ["volume"] = 0.0, ["delta"] = 0.0 };
                if (day.Length > 0)
                {
                    var first = (double)day[0]["price"];
                    info["high"] = day.Max(t => (double)t["price"]);
                    info["low"] = day.Min(t => (double)t["price"]);
                    info["volume"] = day.Sum(t => (double)t["qty"]);
                    info["delta"] = ((double)day[^1]["price"] - first) / first;
                }
                dailyInfo.Add(info);
            }

            return WriteJsonAsync(context, 200, new JObject
            {
                ["latestPrices"] = new JArray(listed.Select(LatestTick)),
                ["24hInfo"] = dailyInfo
            });
        }

        private Task CandlesAsync(HttpContext context)
        {
            var pair = (string)context.Request.RouteValues["pair"];
            if (!long.TryParse(context.Request.Query["timeframe"], out var frame) || frame <= 0
                || !long.TryParse(context.Request.Query["from"], out var from) || !long.TryParse(context.Request.Query["to"], out var to))
                return WriteErrorAsync(context, 400, "timeframe, from and to are required");

            // One bar per frame of the window, as the exchange gives them: a frame without trades is a bar of no
            // volume at the last price before it (frames before the pair's first trade have none).
            var all = PairTrades(pair);
            var candles = new JArray();
            for (var start = from / frame * frame; start < to; start += frame)
            {
                var inFrame = all.Where(t => (long)t["timestamp"] >= Math.Max(start, from) && (long)t["timestamp"] < Math.Min(start + frame, to)).ToArray();
                var before = all.LastOrDefault(t => (long)t["timestamp"] < start);
                if (inFrame.Length == 0 && before == null)
                    continue;
                var prices = inFrame.Length > 0 ? inFrame.Select(t => (double)t["price"]).ToArray() : new[] { (double)before["price"] };
                candles.Add(new JObject
                {
                    ["timestamp"] = start,
                    ["open"] = prices[0],
                    ["high"] = prices.Max(),
                    ["low"] = prices.Min(),
                    ["close"] = prices[^1],
                    ["volume"] = inFrame.Sum(t => (double)t["qty"])
                });
            }
            return WriteJsonAsync(context, 200, new JObject { ["candleHistory"] = candles });
        }

        private Task TradesAsync(HttpContext context)
        {
            var pair = (string)context.Request.RouteValues["pair"];
            long.TryParse(context.Request.Query["from"], out var from);
            var list = PairTrades(pair).Where(t => (long)t["timestamp"] >= from).Select(t => t.DeepClone());
            return WriteJsonAsync(context, 200, new JObject { ["tickHistory"] = new JArray(list) });
        }

        private Task OpenOrdersAsync(HttpContext context)
        {
            if (!TryAuthorize(context, out var session))
                return WriteErrorAsync(context, 401, "Not authorized");

            JObject[] open;
            lock (orders)
                open = orders.Where(o => (string)o["owner"] == session.Username && o["closedTime"] == null).ToArray();
            return WriteJsonAsync(context, 200, new JArray(open.Select(WithoutOwner)));
        }

        private Task CancelOrderAsync(HttpContext context)
        {
            if (!TryAuthorize(context, out var session))
                return WriteErrorAsync(context, 401, "Not authorized");

            var orderId = (string)context.Request.RouteValues["orderId"];
            JObject order;
            lock (orders)
            {
                order = orders.FirstOrDefault(o => (string)o["orderId"] == orderId && (string)o["owner"] == session.Username && o["closedTime"] == null);
                if (order != null)
                    order["closedTime"] = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds();
            }
            return order == null
                ? WriteErrorAsync(context, 404, "Order not found")
                : WriteJsonAsync(context, 200, WithoutOwner(order));
        }

        /// <summary>The pair's tick: its last trade, and the last published best prices or else those of the open orders.</summary>
        private JObject LatestTick(string pair)
        {
            var tick = ComputeTick(pair);
            if (publishedQuotes.TryGetValue(pair, out var quote))
            {
                tick["bid"] = quote.Bid;
                tick["ask"] = quote.Ask;
            }
            var last = PairTrades(pair).LastOrDefault();
            if (last != null)
            {
                tick["price"] = last["price"];
                tick["qty"] = last["qty"];
                tick["seqNumber"] = last["seqNumber"];
            }
            return tick;
        }

        private JObject[] PairTrades(string pair)
        {
            lock (trades)
                return trades.Where(t => (string)t["pair"] == pair).OrderBy(t => (long)t["timestamp"]).ToArray();
        }

        private bool TryAuthorize(HttpContext context, out Session session)
        {
            var auth = context.Request.Headers.Authorization.ToString();
            var token = auth.StartsWith("Bearer ", StringComparison.Ordinal) ? auth.Substring(7).Trim() : null;
            return TryGetSession(token, context.Request.Headers["X-Device-ID"].ToString(), out session);
        }

        private static JObject WithoutOwner(JObject order)
        {
            var copy = (JObject)order.DeepClone();
            copy.Remove("owner");
            return copy;
        }

        private static async Task WriteJsonAsync(HttpContext context, int status, JArray body)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            await context.Response.WriteAsync(body.ToString(Formatting.None));
        }
    }
}
