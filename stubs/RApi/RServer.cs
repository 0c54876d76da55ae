// Stands in for the broker's R|API systems (the market data, trading, profit/loss and history servers an REngine logs
// in to), in process: a server is found by the connection point its engine names. It holds what a test gives it (users
// and their accounts, instruments, trade routes, prices) and does the systems' work on the engines' calls: it checks
// logins, keeps order lines, fills them against its prices, keeps positions and the trades it has seen, and tells every
// logged-in engine that subscribed what changed.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace com.prideren.rapi
{
    public sealed class RServer : IDisposable
    {
        private static readonly ConcurrentDictionary<string, RServer> servers = new();

        internal readonly object sync = new();
        internal readonly Dictionary<string, (string Password, List<AccountInfo> Accounts)> users = new();
        internal readonly List<(RefDataInfo Info, double TickSize)> instruments = new();
        internal readonly List<TradeRouteInfo> routes = new();
        internal readonly List<LineInfo> lines = new();
        internal readonly List<OrderFillReport> fills = new();
        internal readonly Dictionary<string, (long Size, double AvgPrice)> positions = new();
        internal readonly Dictionary<string, (double Bid, int BidSize, double Ask, int AskSize)> quotes = new();
        internal readonly List<TradeInfo> trades = new();
        internal readonly List<REngine> engines = new();
        private long orderNum;

        public string Address { get; }

        public RServer(string address)
        {
            Address = address;
            servers[address] = this;
        }

        internal static RServer Find(string address) => address != null && servers.TryGetValue(address, out var s) ? s : null;

        public void AddUser(string user, string password, params AccountInfo[] accounts)
        {
            lock (sync)
                users[user] = (password, accounts.ToList());
        }

        public void AddInstrument(RefDataInfo info, double tickSize)
        {
            lock (sync)
                instruments.Add((info, tickSize));
        }

        public void AddTradeRoute(string fcmId, string exchange, string route)
        {
            lock (sync)
                routes.Add(new TradeRouteInfo { FcmId = fcmId, Exchange = exchange, TradeRoute = route, Status = "UP" });
        }

        /// <summary>A new best bid/ask: subscribers get it, then resting orders that it reaches are filled.</summary>
        public void Quote(string exchange, string symbol, double bid, int bidSize, double ask, int askSize)
        {
            lock (sync)
            {
                quotes[Key(exchange, symbol)] = (bid, bidSize, ask, askSize);
                var (s, u) = Now();
                foreach (var (e, context) in EnginesFor(exchange, symbol, SubscriptionFlags.Best))
                    e.Post(cb => cb.BestBidAskQuote(
                        new BidInfo { Exchange = exchange, Symbol = symbol, Price = bid, Size = bidSize, Ssboe = s, Usecs = u, Context = context, CallbackType = CallbackType.Update },
                        new AskInfo { Exchange = exchange, Symbol = symbol, Price = ask, Size = askSize, Ssboe = s, Usecs = u, Context = context, CallbackType = CallbackType.Update }));
                MatchAll(exchange, symbol);
            }
        }

        /// <summary>A trade at the exchange: kept for replays, sent to subscribers, then resting orders are matched.</summary>
        public void Trade(string exchange, string symbol, double price, long size, string aggressorSide)
        {
            lock (sync)
            {
                var (s, u) = Now();
                var trade = new TradeInfo { Exchange = exchange, Symbol = symbol, Price = price, Size = size, AggressorSide = aggressorSide, Ssboe = s, Usecs = u, CallbackType = CallbackType.Update };
                trades.Add(trade);
                foreach (var (e, context) in EnginesFor(exchange, symbol, SubscriptionFlags.Prints))
                {
                    var print = new TradeInfo { Exchange = exchange, Symbol = symbol, Price = price, Size = size, AggressorSide = aggressorSide, Ssboe = s, Usecs = u, Context = context, CallbackType = CallbackType.Update };
                    e.Post(cb => cb.TradePrint(print));
                }
                MatchAll(exchange, symbol);
            }
        }

        public void Dispose() => servers.TryRemove(new KeyValuePair<string, RServer>(Address, this));

        internal static string Key(string exchange, string symbol) => exchange + "|" + symbol;

        internal static (int, int) Now()
        {
            var t = DateTimeOffset.UtcNow;
            return ((int)t.ToUnixTimeSeconds(), (int)(t.Ticks % TimeSpan.TicksPerSecond / 10));
        }

        internal (RefDataInfo Info, double TickSize) Instrument(string exchange, string symbol) =>
            instruments.FirstOrDefault(i => i.Info.Exchange == exchange && (i.Info.Symbol == symbol || i.Info.TradingSymbol == symbol));

        /// <summary>The engines subscribed to the flag for the instrument, each with the context its subscription carries
        /// (every update of a subscription carries that same context object).</summary>
        private List<(REngine, object)> EnginesFor(string exchange, string symbol, SubscriptionFlags flag) =>
            engines.Where(e => e.subscriptions.TryGetValue(Key(exchange, symbol), out var f) && (f.Flags & flag) != 0)
                .Select(e => (e, e.subscriptions[Key(exchange, symbol)].Context)).ToList();

        internal void ToAccount(AccountInfo account, Func<REngine, HashSet<string>> set, Action<RCallbacks> call)
        {
            foreach (var e in engines.Where(e => set(e).Contains(account.AccountId)).ToList())
                e.Post(call);
        }

        internal LineInfo Submit(OrderParams p, string linked)
        {
            var (s, u) = Now();
            var line = new LineInfo
            {
                Context = p.Context, Account = p.Account, OrderNum = (++orderNum).ToString(), Exchange = p.Exchange, Symbol = p.Symbol,
                BuySellType = p.BuySellType, OrderType = p.OrderType, OrderDuration = p.Duration, QuantityToFill = p.Qty, Unfilled = p.Qty,
                PriceToFill = p.Price, TriggerPrice = p.TriggerPrice, TriggerCmpOperator = p.TriggerCmpOperator, TriggerPriceId = p.TriggerPriceId,
                TrailByTicks = p.TrailByTicks, TrailByPriceId = p.TrailByPriceId, CancelAfter = p.CancelAfter, CancelSsboe = p.CancelSsboe,
                CancelUsecs = p.CancelUsecs, ToMarketOnReject = p.ToMarketOnReject, UserMsg = p.UserMsg, LinkedOrderNums = linked,
                Status = Constants.LINE_STATUS_OPEN, Ssboe = s, Usecs = u,
            };
            if (!users.Values.Any(v => v.Accounts.Any(a => a.AccountId == p.Account?.AccountId)) || Instrument(p.Exchange, p.Symbol).Info == null || p.Qty <= 0)
            {
                line.Status = Constants.LINE_STATUS_COMPLETE;
                line.CompletionReason = Constants.COMPLETION_REASON_REJECT;
                lines.Add(line);
                Report(line, new OrderRejectReport { RejectedSize = p.Qty, Text = "order rejected: unknown account, symbol or quantity" }, (cb, r) => cb.RejectReport((OrderRejectReport)r));
                return line;
            }
            lines.Add(line);
            Update(line);
            Match(line);
            return line;
        }

        internal void Update(LineInfo line)
        {
            var copy = line.Copy();
            ToAccount(line.Account, e => e.orderAccounts, cb => cb.LineUpdate(copy));
        }

        internal void Report(LineInfo line, OrderReport r, Action<RCallbacks, OrderReport> call)
        {
            (r.Ssboe, r.Usecs) = Now();
            r.Context = line.Context; r.Account = line.Account; r.OrderNum = line.OrderNum; r.Exchange = line.Exchange; r.Symbol = line.Symbol;
            r.BuySellType = line.BuySellType; r.OrderType = line.OrderType; r.UserMsg = line.UserMsg;
            ToAccount(line.Account, e => e.orderAccounts, cb => call(cb, r));
        }

        private void MatchAll(string exchange, string symbol)
        {
            foreach (var line in lines.Where(l => l.Exchange == exchange && l.Symbol == symbol && l.Status != Constants.LINE_STATUS_COMPLETE).ToList())
                Match(line);
        }

        /// <summary>Fills an open line when the book or the last trade reaches it: buys at the ask, sells at the bid
        /// (at the last trade when no quote is known); stops trigger on the last trade.</summary>
        internal void Match(LineInfo line)
        {
            var buy = line.BuySellType == Constants.BUY_SELL_TYPE_BUY;
            var last = trades.LastOrDefault(t => t.Exchange == line.Exchange && t.Symbol == line.Symbol)?.Price ?? double.NaN;
            double price = double.NaN;
            if (quotes.TryGetValue(Key(line.Exchange, line.Symbol), out var q))
                price = buy ? q.Ask : q.Bid;
            if (double.IsNaN(price) || price <= 0)
                price = last;
            if (double.IsNaN(price))
                return;

            var t = line.OrderType;
            if (t == Constants.ORDER_TYPE_STOP_MARKET || t == Constants.ORDER_TYPE_STOP_LIMIT || t == Constants.ORDER_TYPE_MKT_IF_TOUCHED || t == Constants.ORDER_TYPE_LMT_IF_TOUCHED)
            {
                var watched = double.IsNaN(last) ? price : last;
                var above = watched >= line.TriggerPrice;
                var below = watched <= line.TriggerPrice;
                var stop = t == Constants.ORDER_TYPE_STOP_MARKET || t == Constants.ORDER_TYPE_STOP_LIMIT;
                if (!(stop ? (buy ? above : below) : (buy ? below : above)))
                    return;
            }
            if ((t == Constants.ORDER_TYPE_LIMIT || t == Constants.ORDER_TYPE_STOP_LIMIT || t == Constants.ORDER_TYPE_LMT_IF_TOUCHED)
                && (buy ? price > line.PriceToFill : price < line.PriceToFill))
                return;

            var size = line.Unfilled;
            var key = line.Account.AccountId + "|" + Key(line.Exchange, line.Symbol);
            positions.TryGetValue(key, out var pos);
            var signed = buy ? size : -size;
            var newSize = pos.Size + signed;
            var disposition = pos.Size == 0 || Math.Sign(pos.Size) == Math.Sign(signed) ? "opening" : "closing";
            var avg = newSize == 0 ? 0 : Math.Sign(newSize) != Math.Sign(pos.Size) ? price
                : disposition == "opening" ? (pos.AvgPrice * Math.Abs(pos.Size) + price * size) / Math.Abs(newSize) : pos.AvgPrice;
            positions[key] = (newSize, avg);

            line.Filled += size;
            line.Unfilled = 0;
            line.AvgFillPrice = price;
            line.Status = Constants.LINE_STATUS_COMPLETE;
            line.CompletionReason = Constants.COMPLETION_REASON_FILL;
            var fill = new OrderFillReport { FillPrice = price, FillSize = size, TotalFilled = line.Filled, PositionDisposition = disposition };
            Report(line, fill, (cb, r) => cb.FillReport((OrderFillReport)r));
            fills.Add(fill);
            Update(line);
            var pnl = Pnl(line.Account, line.Exchange, line.Symbol);
            ToAccount(line.Account, e => e.pnlAccounts, cb => cb.PnlUpdate(pnl));

            // The other orders of a one-cancels-all group go when one of them fills.
            if (!string.IsNullOrEmpty(line.LinkedOrderNums))
                foreach (var other in lines.Where(l => l != line && l.LinkedOrderNums == line.LinkedOrderNums && l.Status != Constants.LINE_STATUS_COMPLETE).ToList())
                    Cancel(other);
        }

        internal PnlInfo Pnl(AccountInfo account, string exchange, string symbol)
        {
            positions.TryGetValue(account.AccountId + "|" + Key(exchange, symbol), out var pos);
            var (s, u) = Now();
            return new PnlInfo
            {
                Account = account, Exchange = exchange, Symbol = symbol, Ssboe = s, Usecs = u,
                Position = new LongData(pos.Size),
                AvgOpenFillPrice = pos.Size == 0 ? default : new DoubleData(pos.AvgPrice),
            };
        }

        internal bool Cancel(LineInfo line)
        {
            if (line == null || line.Status == Constants.LINE_STATUS_COMPLETE)
                return false;
            line.Status = Constants.LINE_STATUS_COMPLETE;
            line.CompletionReason = Constants.COMPLETION_REASON_CANCEL;
            Report(line, new OrderCancelReport { CancelledSize = line.Unfilled }, (cb, r) => cb.CancelReport((OrderCancelReport)r));
            Update(line);
            return true;
        }
    }
}
