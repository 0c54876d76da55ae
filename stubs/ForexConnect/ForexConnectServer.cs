// Stand-in for the broker's trading server that the ForexConnect API (fxcore2) talks to, in-process: the users that
// may log in, the system properties, timeframes, accounts, offers, orders, open and closed trades and price history a
// test fills, and the answers to the sessions' requests. Orders change the book: a market order fills at the offer's
// price (buy at the ask, sell at the bid) into a trade or, given a TradeID, closes that trade (its gross P/L, in the
// quote currency, booked to the balance); an entry order (LE limit, SE stop) rests until the offer's price reaches its
// rate (SetPrices); DeleteOrder removes one. Pegged (trailing) stops are not modelled. Each change reaches the
// logged-in sessions as table updates. Snapshots hold the candles from their start up to (not at) their end.
using static fxcore2.O2GRequestParamsEnum;

namespace fxcore2
{
    public sealed class ForexConnectServer
    {
        private readonly List<O2GSession> sessions = new();
        private int lastId;

        public Dictionary<string, string> Users { get; } = new();
        public Dictionary<string, string> SystemProperties { get; } = new();
        public List<O2GTimeframe> Timeframes { get; } = new();
        public List<O2GAccountRow> Accounts { get; } = new();
        public List<O2GOfferRow> Offers { get; } = new();
        public List<O2GOrderRow> Orders { get; } = new();
        public List<O2GTradeRow> Trades { get; } = new();
        public List<O2GClosedTradeRow> ClosedTrades { get; } = new();
        /// <summary>The candles (for ticks, with equal prices) by instrument and timeframe id.</summary>
        public Dictionary<(string Instrument, string Timeframe), List<O2GCandle>> History { get; } = new();

        /// <summary>Moves an offer's prices, sends the update and fills the entry orders the new prices reach.</summary>
        public void SetPrices(string offerId, double bid, double ask, DateTime time)
        {
            lock (sessions)
            {
                var updates = new O2GResponse(O2GResponseType.TablesUpdates);
                Put(updates, O2GTableType.Offers, Offers, o => o.OfferID == offerId, Offers.Find(o => o.OfferID == offerId) with { Bid = bid, Ask = ask, Time = time });
                foreach (var order in Orders.Where(o => o.OfferID == offerId).ToList())
                    Match(order, updates);
                Send(updates);
            }
        }

        internal bool LogIn(O2GSession session, string user, string password)
        {
            lock (sessions)
            {
                if (user == null || !Users.TryGetValue(user, out var known) || known != password)
                    return false;
                sessions.Add(session);
                return true;
            }
        }

        internal void LogOut(O2GSession session)
        {
            lock (sessions)
                sessions.Remove(session);
        }

        internal void Handle(O2GSession session, O2GRequest request)
        {
            lock (sessions)
            {
                var updates = new O2GResponse(O2GResponseType.TablesUpdates);
                try
                {
                    session.Completed(request.RequestID, Answer(request, updates));
                }
                catch (InvalidOperationException e)
                {
                    session.Failed(request.RequestID, e.Message);
                    return;
                }
                Send(updates);
            }
        }

        private O2GResponse Answer(O2GRequest request, O2GResponse updates)
        {
            switch (request.Command)
            {
                case "Refresh":
                    var accountId = request.Get(AccountID);
                    var (type, rows) = request.Table switch
                    {
                        O2GTableType.Offers => (O2GResponseType.GetOffers, Offers.Cast<object>()),
                        O2GTableType.Accounts => (O2GResponseType.GetAccounts, Accounts),
                        O2GTableType.Orders => (O2GResponseType.GetOrders, Orders.Where(o => accountId == null || o.AccountID == accountId)),
                        O2GTableType.Trades => (O2GResponseType.GetTrades, Trades),
                        O2GTableType.ClosedTrades => (O2GResponseType.GetClosedTrades, ClosedTrades),
                        _ => throw new InvalidOperationException("The table " + request.Table + " is not served"),
                    };
                    var table = new O2GResponse(type, request.RequestID);
                    table.Rows.AddRange(rows);
                    return table;
                case "MarketDataSnapshot":
                    var snapshot = new O2GResponse(O2GResponseType.MarketDataSnapshot, request.RequestID);
                    if (History.TryGetValue((request.Instrument, request.Timeframe.ID), out var candles))
                        snapshot.Rows.AddRange(candles.Where(c => c.Date >= request.From && c.Date < request.To).OrderBy(c => c.Date).TakeLast(request.MaxBars));
                    return snapshot;
                case "CreateEntityOrder":
                    var offer = Find(Offers, o => o.OfferID == request.Get(OfferID), "offer") with { SubscriptionStatus = request.Get(SubscriptionStatus) };
                    Put(updates, O2GTableType.Offers, Offers, o => o.OfferID == offer.OfferID, offer);
                    return Ordered(request, null);
                case "CreateOrder":
                    Find(Accounts, a => a.AccountID == request.Get(AccountID), "account");
                    Find(Offers, o => o.OfferID == request.Get(OfferID), "offer");
                    if (request.Get(TradeID) is { } tradeId)
                        Find(Trades, t => t.TradeID == tradeId, "trade");
                    var order = new O2GOrderRow
                    {
                        OrderID = (++lastId).ToString(), AccountID = request.Get(AccountID), OfferID = request.Get(OfferID), TradeID = request.Get(TradeID),
                        Type = request.Get(OrderType), Status = "W", StatusTime = DateTime.UtcNow, BuySell = request.Get(BuySell),
                        Rate = Convert.ToDouble(request.Parameters.GetValueOrDefault(Rate, 0.0)), OriginAmount = Amount(request),
                        TimeInForce = request.Get(TimeInForce), RequestTXT = request.Get(CustomID),
                    };
                    Orders.Add(order);
                    updates.Rows.Add(new O2GTableUpdate(O2GTableType.Orders, O2GTableUpdateType.Insert, order));
                    Match(order, updates);
                    return Ordered(request, order.OrderID);
                case "EditOrder":
                    var edited = Find(Orders, o => o.OrderID == request.Get(OrderID), "order");
                    edited = edited with { Rate = Convert.ToDouble(request.Parameters.GetValueOrDefault(Rate, edited.Rate)), OriginAmount = Amount(request), StatusTime = DateTime.UtcNow };
                    Put(updates, O2GTableType.Orders, Orders, o => o.OrderID == edited.OrderID, edited);
                    Match(edited, updates);
                    return Ordered(request, edited.OrderID);
                case "DeleteOrder":
                    var deleted = Find(Orders, o => o.OrderID == request.Get(OrderID), "order");
                    Orders.Remove(deleted);
                    updates.Rows.Add(new O2GTableUpdate(O2GTableType.Orders, O2GTableUpdateType.Delete, deleted with { Status = "C", StatusTime = DateTime.UtcNow }));
                    return Ordered(request, deleted.OrderID);
                default:
                    throw new InvalidOperationException("Unknown command " + request.Command);
            }
        }

        /// <summary>Fills an order when the offer's price reaches it: a market order at once, an entry order at its rate.</summary>
        private void Match(O2GOrderRow order, O2GResponse updates)
        {
            var offer = Offers.Find(o => o.OfferID == order.OfferID);
            var buy = order.BuySell == "B";
            var price = buy ? offer.Ask : offer.Bid;
            var reached = order.Type switch
            {
                "LE" => buy ? price <= order.Rate : price >= order.Rate,
                "SE" => buy ? price >= order.Rate : price <= order.Rate,
                _ => true,
            };
            if (!reached)
                return;
            var now = DateTime.UtcNow;
            Orders.RemoveAll(o => o.OrderID == order.OrderID);
            var trade = Trades.Find(t => t.TradeID == order.TradeID);
            if (trade == null)
            {
                trade = new O2GTradeRow
                {
                    TradeID = (++lastId).ToString(), AccountID = order.AccountID, OfferID = order.OfferID, Amount = order.OriginAmount, BuySell = order.BuySell,
                    OpenRate = price, OpenTime = now, OpenOrderID = order.OrderID, OpenOrderRequestTXT = order.RequestTXT,
                };
                Trades.Add(trade);
                updates.Rows.Add(new O2GTableUpdate(O2GTableType.Trades, O2GTableUpdateType.Insert, trade));
            }
            else
            {
                var amount = Math.Min(order.OriginAmount, trade.Amount);
                var gross = (price - trade.OpenRate) * amount * (trade.BuySell == "B" ? 1 : -1);
                ClosedTrades.Add(new O2GClosedTradeRow
                {
                    AccountID = trade.AccountID, OfferID = trade.OfferID, Amount = amount, BuySell = trade.BuySell, TradeIDOrigin = trade.TradeID,
                    TradeIDRemain = amount < trade.Amount ? trade.TradeID : string.Empty, OpenOrderID = trade.OpenOrderID, OpenRate = trade.OpenRate,
                    OpenTime = trade.OpenTime, OpenOrderRequestTXT = trade.OpenOrderRequestTXT, CloseOrderID = order.OrderID, CloseRate = price,
                    CloseTime = now, CloseOrderRequestTXT = order.RequestTXT, GrossPL = gross,
                });
                Put(updates, O2GTableType.Trades, Trades, t => t.TradeID == trade.TradeID, amount < trade.Amount ? trade with { Amount = trade.Amount - amount } : null);
                var account = Accounts.Find(a => a.AccountID == trade.AccountID);
                Put(updates, O2GTableType.Accounts, Accounts, a => a.AccountID == account.AccountID, account with { Balance = account.Balance + gross });
            }
            updates.Rows.Add(new O2GTableUpdate(O2GTableType.Orders, O2GTableUpdateType.Delete, order with { Status = "F", FilledAmount = order.OriginAmount, ExecutionRate = price, StatusTime = now }));
        }

        /// <summary>Puts a changed row in place of the one found (an Update), or removes that one when there is none (a Delete).</summary>
        private static void Put<T>(O2GResponse updates, O2GTableType table, List<T> rows, Predicate<T> match, T row) where T : class
        {
            var index = rows.FindIndex(match);
            updates.Rows.Add(new O2GTableUpdate(table, row == null ? O2GTableUpdateType.Delete : O2GTableUpdateType.Update, row ?? rows[index]));
            if (row == null)
                rows.RemoveAt(index);
            else
                rows[index] = row;
        }

        private static T Find<T>(List<T> rows, Predicate<T> match, string name) => rows.Find(match) ?? throw new InvalidOperationException("No such " + name);

        private static int Amount(O2GRequest request)
            => Convert.ToInt32(request.Parameters.GetValueOrDefault(O2GRequestParamsEnum.Amount)) is > 0 and var amount ? amount : throw new InvalidOperationException("The amount must be positive");

        private static O2GResponse Ordered(O2GRequest request, string orderId) => new(O2GResponseType.CreateOrderResponse, request.RequestID) { OrderID = orderId };

        private void Send(O2GResponse updates)
        {
            if (updates.Rows.Count > 0)
                sessions.ForEach(session => session.Updated(updates));
        }
    }
}
