// Stand-in for the R|API engine (com.prideren.rapi.REngine and its REngineParams): the client's session with the
// broker's systems. login finds the systems (an RServer) at the connection points it is given and logs in there; every
// request is answered, and every subscribed change reported, through the caller's RCallbacks on the engine's own
// thread, one after another, as the library does. Only the calls the vendor makes.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;

namespace com.prideren.rapi
{
    public class REngineParams
    {
        public string AppName { get; set; }
        public string AppVersion { get; set; }
        public string AdmCnnctPt { get; set; }
        public string DmnSrvrAddr { get; set; }
        public string DomainName { get; set; }
        public string LicSrvrAddr { get; set; }
        public string LocBrokAddr { get; set; }
        public string LoggerAddr { get; set; }
        public string LogFilePath { get; set; }
        public AdmCallbacks AdmCallbacks { get; set; }
    }

    public class REngine
    {
        private readonly REngineParams parameters;
        private readonly BlockingCollection<Action> queue = new();
        private RCallbacks callbacks;
        private RServer server;
        private string user;
        internal readonly Dictionary<string, (SubscriptionFlags Flags, object Context)> subscriptions = new();
        internal readonly HashSet<string> orderAccounts = new(), pnlAccounts = new(), bracketAccounts = new();

        public REngine(REngineParams oParams)
        {
            parameters = oParams;
            new Thread(() => { foreach (var a in queue.GetConsumingEnumerable()) a(); }) { IsBackground = true, Name = "R|API" }.Start();
        }

        internal void Post(Action<RCallbacks> call)
        {
            var cb = callbacks;
            if (cb != null && !queue.IsAddingCompleted)
                queue.Add(() => call(cb));
        }

        private void Alert(AlertType type, ConnectionId id, int rpCode = 0, string message = null)
        {
            var info = new AlertInfo { AlertType = type, ConnectionId = id, RpCode = rpCode, Message = message };
            Post(cb => cb.Alert(info));
            parameters.AdmCallbacks?.Alert(info);
        }

        /// <summary>Logs in to the systems at the given connection points (a null point skips that system): each one
        /// opens and completes its login, or the login fails with "permission denied" for a wrong user or password.</summary>
        public void login(RCallbacks oCallbacks, string sUser, string sPassword, string sMdCnnctPt, string sTsCnnctPt, string sPnlCnnctPt, string sIhCnnctPt)
        {
            callbacks = oCallbacks;
            var points = new[] { (sMdCnnctPt, ConnectionId.MarketData), (sTsCnnctPt, ConnectionId.TradingSystem), (sPnlCnnctPt, ConnectionId.PnL), (sIhCnnctPt, ConnectionId.History) }
                .Where(p => p.Item1 != null).ToList();
            foreach (var (point, id) in points)
            {
                var found = RServer.Find(point);
                if (found == null)
                {
                    Alert(AlertType.ConnectionBroken, id, 11, "no server at " + point);
                    continue;
                }
                Alert(AlertType.ConnectionOpened, id);
                lock (found.sync)
                {
                    if (!found.users.TryGetValue(sUser ?? string.Empty, out var u) || u.Password != sPassword)
                    {
                        Alert(AlertType.LoginFailed, id, 13, OMErrorsText(13));
                        continue;
                    }
                    server = found;
                    user = sUser;
                    if (!found.engines.Contains(this))
                        found.engines.Add(this);
                }
                Alert(AlertType.LoginComplete, id);
            }
        }

        private static string OMErrorsText(int code) => com.prideren.omne.om.OMErrors.OMgetErrorDesc(code);

        private void Do(Action<RServer> work)
        {
            var s = server ?? throw new InvalidOperationException("not logged in");
            lock (s.sync)
                work(s);
        }

        public void logout()
        {
            var s = server;
            if (s != null)
                lock (s.sync)
                    s.engines.Remove(this);
            server = null;
        }

        public void shutdown()
        {
            logout();
            queue.CompleteAdding();
        }

        // Reference data

        public void getUserProfile(ConnectionId connectionId, object context) => Do(s => Post(cb => cb.UserProfile(new UserProfileInfo { Context = context, User = user })));

        public void getAccounts(string sStatus) => Do(s =>
        {
            var list = new AccountListInfo { Accounts = s.users[user].Accounts.Where(a => sStatus == null || a.RmsInfo?.Status == sStatus).ToList() };
            Post(cb => cb.AccountList(list));
        });

        public void listTradeRoutes(object context) => Do(s =>
        {
            var fcms = s.users[user].Accounts.Select(a => a.FcmId).ToHashSet();
            var info = new TradeRouteListInfo { Context = context, TradeRoutes = s.routes.Where(r => fcms.Contains(r.FcmId)).ToList() };
            Post(cb => cb.TradeRouteList(info));
        });

        public void listExchanges(object context) => Do(s =>
        {
            var info = new ExchangeListInfo { Context = context, Exchanges = s.instruments.Select(i => i.Info.Exchange).Distinct().ToList() };
            Post(cb => cb.ExchangeList(info));
        });

        public void getRefData(string sExchange, string sSymbol, object context) => Do(s =>
        {
            var found = s.Instrument(sExchange, sSymbol).Info;
            var info = found == null ? new RefDataInfo { Exchange = sExchange, Symbol = sSymbol, RpCode = 7 } : Copy(found);
            info.Context = context;
            Post(cb => cb.RefData(info));
        });

        private static RefDataInfo Copy(RefDataInfo i) => i.Copy();

        public void getPriceIncrInfo(string sExchange, string sSymbol, object context) => Do(s =>
        {
            var found = s.Instrument(sExchange, sSymbol);
            var info = new PriceIncrInfo { Exchange = sExchange, Symbol = sSymbol, Context = context, RpCode = found.Info == null ? 7 : 0 };
            if (found.Info != null)
                info.Rows.Add(new PriceIncrRow { FirstOperator = CmpOperator.None, LastOperator = CmpOperator.None, PriceIncr = found.TickSize });
            Post(cb => cb.PriceIncrUpdate(info));
        });

        public void searchInstrument(string sExchange, ReadOnlyCollection<SearchTerm> terms, object context) => Do(s =>
        {
            var info = new InstrumentSearchInfo
            {
                Context = context,
                Instruments = s.instruments.Select(i => i.Info).Where(i => (string.IsNullOrEmpty(sExchange) || i.Exchange == sExchange) && terms.All(t => Matches(i, t))).Select(Copy).ToList()
            };
            Post(cb => cb.InstrumentSearch(info));
        });

        private static bool Matches(RefDataInfo i, SearchTerm t)
        {
            var values = t.Field switch
            {
                SearchField.Exchange => new[] { i.Exchange },
                SearchField.ProductCode => new[] { i.ProductCode },
                SearchField.InstrumentType => new[] { i.InstrumentType },
                SearchField.Symbol => new[] { i.Symbol },
                SearchField.Description => new[] { i.Description },
                SearchField.ExpirationDate => new[] { i.Expiration },
                _ => new[] { i.Exchange, i.ProductCode, i.InstrumentType, i.Symbol, i.Description, i.Expiration },
            };
            var c = t.CaseSensitive ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            return values.Any(v => v != null && t.Term != null && t.Operator switch
            {
                SearchOperator.Equals => string.Equals(v, t.Term, c),
                SearchOperator.StartsWith => v.StartsWith(t.Term, c),
                SearchOperator.EndsWith => v.EndsWith(t.Term, c),
                _ => v.Contains(t.Term, c),
            });
        }

        public void getInstrumentByUnderlying(string sUnderlying, string sExchange, string sExpiration, object context) => Do(s =>
        {
            var found = s.instruments.Select(i => i.Info).Where(i => i.Underlying == sUnderlying && i.Exchange == sExchange && (sExpiration == null || i.Expiration == sExpiration)).ToList();
            var info = new InstrumentByUnderlyingInfo { Context = context, Instruments = found.Select(Copy).ToList(), Expirations = found.Select(i => i.Expiration).Distinct().ToList() };
            Post(cb => cb.InstrumentByUnderlying(info));
        });

        public void listBinaryContracts(string sExchange, string sProductCode, object context) =>
            Do(s => Post(cb => cb.BinaryContractList(new BinaryContractListInfo { Context = context })));

        public void getProductRmsInfo(AccountInfo account, object context) =>
            Do(s => Post(cb => cb.ProductRmsList(new ProductRmsListInfo { Context = context, Account = account })));

        // Market data

        public void subscribe(string sExchange, string sSymbol, SubscriptionFlags flags, object context) => Do(s =>
        {
            subscriptions[RServer.Key(sExchange, sSymbol)] = (flags, context);
            if ((flags & SubscriptionFlags.Best) != 0 && s.quotes.TryGetValue(RServer.Key(sExchange, sSymbol), out var q))
            {
                var (ss, us) = RServer.Now();
                Post(cb => cb.BestBidAskQuote(
                    new BidInfo { Exchange = sExchange, Symbol = sSymbol, Price = q.Bid, Size = q.BidSize, Ssboe = ss, Usecs = us, Context = context, CallbackType = CallbackType.Image },
                    new AskInfo { Exchange = sExchange, Symbol = sSymbol, Price = q.Ask, Size = q.AskSize, Ssboe = ss, Usecs = us, Context = context, CallbackType = CallbackType.Image }));
            }
        });

        public void unsubscribe(string sExchange, string sSymbol) => Do(s => subscriptions.Remove(RServer.Key(sExchange, sSymbol)));

        public void subscribeByUnderlying(string sUnderlying, string sExchange, string sExpiration, SubscriptionFlags flags, object context) => Do(s =>
        {
            foreach (var i in s.instruments.Select(i => i.Info).Where(i => i.Underlying == sUnderlying && i.Exchange == sExchange && i.Expiration == sExpiration))
                subscriptions[RServer.Key(i.Exchange, i.Symbol)] = (flags, context);
        });

        public void unsubscribeByUnderlying(string sUnderlying, string sExchange, string sExpiration) => Do(s =>
        {
            foreach (var i in s.instruments.Select(i => i.Info).Where(i => i.Underlying == sUnderlying && i.Exchange == sExchange && i.Expiration == sExpiration))
                subscriptions.Remove(RServer.Key(i.Exchange, i.Symbol));
        });

        /// <summary>The book as the server knows it: its best bid and ask.</summary>
        public void rebuildBook(string sExchange, string sSymbol, object context) => Do(s =>
        {
            var (ss, us) = RServer.Now();
            var book = new OrderBookInfo { Exchange = sExchange, Symbol = sSymbol, Context = context, Ssboe = ss, Usecs = us, CallbackType = CallbackType.Image };
            if (s.quotes.TryGetValue(RServer.Key(sExchange, sSymbol), out var q))
            {
                book.Bids.Add(new BidInfo { Exchange = sExchange, Symbol = sSymbol, Price = q.Bid, Size = q.BidSize, NumOrders = 1 });
                book.Asks.Add(new AskInfo { Exchange = sExchange, Symbol = sSymbol, Price = q.Ask, Size = q.AskSize, NumOrders = 1 });
            }
            Post(cb => cb.LimitOrderBook(book));
        });

        public void subscribeDbo(string sExchange, string sSymbol, double dPrice, object context) => Do(s => { });

        public void unsubscribeDbo(string sExchange, string sSymbol, double dPrice, object context) => Do(s => { });

        public void rebuildDboBook(string sExchange, string sSymbol, double dPrice, object context) =>
            Do(s => Post(cb => cb.DboBookRebuild(new DboBookRebuildInfo { Exchange = sExchange, Symbol = sSymbol, Context = context })));

        // History: the trades the server has seen

        public void replayTrades(string sExchange, string sSymbol, int iStartSsboe, int iEndSsboe, object context) => Do(s =>
        {
            foreach (var t in s.trades.Where(t => t.Exchange == sExchange && t.Symbol == sSymbol && t.Ssboe >= iStartSsboe && t.Ssboe <= iEndSsboe).ToList())
            {
                var h = new TradeInfo { Exchange = t.Exchange, Symbol = t.Symbol, Price = t.Price, Size = t.Size, AggressorSide = t.AggressorSide, Ssboe = t.Ssboe, Usecs = t.Usecs, Context = context, CallbackType = CallbackType.History };
                Post(cb => cb.TradePrint(h));
            }
            Post(cb => cb.TradeReplay(new TradeReplayInfo { Exchange = sExchange, Symbol = sSymbol, Context = context }));
        });

        /// <summary>Tick bars of the trades seen in the window (one bar per SpecifiedTicks trades); other bar types have no data here.</summary>
        public void replayBars(ReplayBarParams p) => Do(s =>
        {
            var ticks = s.trades.Where(t => t.Exchange == p.Exchange && t.Symbol == p.Symbol && t.Ssboe >= p.StartSsboe && t.Ssboe <= p.EndSsboe).ToList();
            if (p.Type != BarType.Tick || ticks.Count == 0)
            {
                Post(cb => cb.BarReplay(new BarReplayInfo { Exchange = p.Exchange, Symbol = p.Symbol, Context = p.Context, RpCode = 7 }));
                return;
            }
            foreach (var chunk in ticks.Chunk(Math.Max(1, p.SpecifiedTicks)))
            {
                var bar = new BarInfo
                {
                    Exchange = p.Exchange, Symbol = p.Symbol, Context = p.Context, Type = p.Type, CallbackType = CallbackType.History,
                    StartSsboe = chunk[0].Ssboe, StartUsecs = chunk[0].Usecs, EndSsboe = chunk[^1].Ssboe, EndUsecs = chunk[^1].Usecs,
                    Ssboe = chunk[^1].Ssboe, Usecs = chunk[^1].Usecs,
                    OpenPrice = chunk[0].Price, HighPrice = chunk.Max(t => t.Price), LowPrice = chunk.Min(t => t.Price), ClosePrice = chunk[^1].Price,
                    Volume = chunk.Sum(t => t.Size), NumTrades = chunk.Length,
                };
                Post(cb => cb.Bar(bar));
            }
            Post(cb => cb.BarReplay(new BarReplayInfo { Exchange = p.Exchange, Symbol = p.Symbol, Context = p.Context }));
        });

        // Accounts and orders

        public void subscribeOrder(AccountInfo account) => Do(s => orderAccounts.Add(account.AccountId));
        public void unsubscribeOrder(AccountInfo account) => Do(s => orderAccounts.Remove(account.AccountId));
        public void subscribePnl(AccountInfo account) => Do(s => pnlAccounts.Add(account.AccountId));
        public void unsubscribePnl(AccountInfo account) => Do(s => pnlAccounts.Remove(account.AccountId));
        public void subscribeBracket(AccountInfo account) => Do(s => bracketAccounts.Add(account.AccountId));
        public void unsubscribeBracket(AccountInfo account) => Do(s => bracketAccounts.Remove(account.AccountId));
        public void subscribeAutoLiquidate(AccountInfo account) => Do(s => { });
        public void unsubscribeAutoLiquidate(AccountInfo account) => Do(s => { });

        private static List<LineInfo> Lines(RServer s, AccountInfo account, Func<LineInfo, bool> which) =>
            s.lines.Where(l => l.Account.AccountId == account.AccountId && which(l)).Select(l => l.Copy()).ToList();

        public void replayOpenOrders(AccountInfo account, object context) => Do(s =>
        {
            var info = new OrderReplayInfo { Context = context, Account = account, Orders = Lines(s, account, l => l.Status != Constants.LINE_STATUS_COMPLETE) };
            Post(cb => cb.OpenOrderReplay(info));
        });

        public void replayAllOrders(AccountInfo account, int iStartSsboe, int iEndSsboe, object context) => Do(s =>
        {
            var info = new OrderReplayInfo { Context = context, Account = account, Orders = Lines(s, account, l => l.Ssboe >= iStartSsboe && l.Ssboe <= iEndSsboe) };
            Post(cb => cb.OrderReplay(info));
        });

        public void replayHistoricalOrders(AccountInfo account, string sDate, object context) => Do(s =>
        {
            var info = new OrderReplayInfo { Context = context, Account = account, Orders = Lines(s, account, l => DateTimeOffset.FromUnixTimeSeconds(l.Ssboe).UtcDateTime.ToString("yyyyMMdd") == sDate) };
            Post(cb => cb.OrderReplay(info));
        });

        public void replayExecutions(AccountInfo account, int iStartSsboe, int iEndSsboe, object context) => Do(s =>
        {
            var all = iStartSsboe == 0 && iEndSsboe == 0;
            var info = new ExecutionReplayInfo { Context = context, Account = account, Executions = s.fills.Where(f => f.Account.AccountId == account.AccountId && (all || f.Ssboe >= iStartSsboe && f.Ssboe <= iEndSsboe)).ToList() };
            Post(cb => cb.ExecutionReplay(info));
        });

        public void replayPnl(AccountInfo account, object context) => Do(s =>
        {
            var info = new PnlReplayInfo { Context = context, Account = account };
            foreach (var key in s.positions.Keys.Where(k => k.StartsWith(account.AccountId + "|")))
            {
                var parts = key.Split('|');
                info.PnlInfoList.Add(s.Pnl(account, parts[1], parts[2]));
            }
            Post(cb => cb.PnlReplay(info));
        });

        public void replayBrackets(AccountInfo account, object context) =>
            Do(s => Post(cb => cb.BracketReplay(new BracketReplayInfo { Context = context, Account = account })));

        public void sendOrderList(ReadOnlyCollection<OrderParams> orders) => Do(s =>
        {
            foreach (var p in orders)
                s.Submit(p, null);
        });

        /// <summary>Orders of which the first fill cancels the rest.</summary>
        public void sendOcaList(string sOrderOperationType, ReadOnlyCollection<OrderParams> orders) => Do(s =>
        {
            var group = "oca" + Guid.NewGuid().ToString("N");
            foreach (var p in orders)
                s.Submit(p, group);
        });

        /// <summary>The order goes in as any order; its bracket is kept and told to the account's bracket subscribers.</summary>
        public void sendBracketOrder(OrderParams order, BracketParams bracket) => Do(s =>
        {
            var line = s.Submit(order, null);
            var info = new BracketInfo { Account = order.Account, OrderNum = line.OrderNum, TrailingStop = bracket.TrailingStop, Targets = bracket.Targets.ToList(), Stops = bracket.Stops.ToList() };
            s.ToAccount(order.Account, e => e.bracketAccounts, cb => cb.BracketUpdate(info));
        });

        public void modifyOrder(ModifyOrderParams p) => Do(s =>
        {
            var line = s.lines.FirstOrDefault(l => l.OrderNum == p.OrderNum && l.Account.AccountId == p.Account?.AccountId);
            if (line == null || line.Status == Constants.LINE_STATUS_COMPLETE)
            {
                var r = new OrderNotModifiedReport { Text = "order is not working" };
                if (line != null)
                    s.Report(line, r, (cb, x) => cb.NotModifiedReport((OrderNotModifiedReport)x));
                return;
            }
            if (p.QtyFlag) { line.QuantityToFill = p.Qty; line.Unfilled = p.Qty - line.Filled; }
            if (!double.IsNaN(p.Price)) line.PriceToFill = p.Price;
            if (!double.IsNaN(p.TriggerPrice)) line.TriggerPrice = p.TriggerPrice;
            if (p.TrailByTicksFlag) line.TrailByTicks = p.TrailByTicks;
            line.Context = p.Context;
            line.Status = Constants.LINE_STATUS_MODIFIED;
            s.Report(line, new OrderModifyReport(), (cb, x) => cb.ModifyReport((OrderModifyReport)x));
            s.Update(line);
            line.Status = Constants.LINE_STATUS_OPEN;
            s.Update(line);
            s.Match(line);
        });

        public void cancelOrder(AccountInfo account, string sOrderNum, string sEntryType, string sTradingAlgorithm, string sUserMsg, string sUserTag, object context) => Do(s =>
        {
            var line = s.lines.FirstOrDefault(l => l.OrderNum == sOrderNum && l.Account.AccountId == account.AccountId);
            if (line != null)
                line.Context = context;
            if (!s.Cancel(line) && line != null)
                s.Report(line, new OrderNotCancelledReport { Text = "order is not working" }, (cb, x) => cb.NotCancelledReport((OrderNotCancelledReport)x));
        });

        /// <summary>Cancels the account's working orders in the symbol and flattens its position with a market order.</summary>
        public void exitPosition(AccountInfo account, string sExchange, string sSymbol, string sEntryType, string sTradingAlgorithm, string sOrigin, string sUserMsg, string sUserTag, object context) => Do(s =>
        {
            foreach (var l in s.lines.Where(l => l.Account.AccountId == account.AccountId && l.Exchange == sExchange && l.Symbol == sSymbol).ToList())
                s.Cancel(l);
            s.positions.TryGetValue(account.AccountId + "|" + RServer.Key(sExchange, sSymbol), out var pos);
            if (pos.Size == 0)
                return;
            var route = s.routes.FirstOrDefault(r => r.Exchange == sExchange && r.FcmId == account.FcmId)?.TradeRoute;
            s.Submit(new OrderParams
            {
                Context = context, Account = account, Exchange = sExchange, Symbol = sSymbol, Qty = (int)Math.Abs(pos.Size), TradeRoute = route,
                BuySellType = pos.Size > 0 ? Constants.BUY_SELL_TYPE_SELL : Constants.BUY_SELL_TYPE_BUY, OrderType = Constants.ORDER_TYPE_MARKET,
                Duration = Constants.ORDER_DURATION_DAY, EntryType = sEntryType, UserMsg = sUserMsg,
            }, null);
        });

        /// <summary>Puts the orders into one one-cancels-all group.</summary>
        public void linkOrders(ReadOnlyCollection<AccountInfo> accounts, ReadOnlyCollection<string> orderNums) => Do(s =>
        {
            var group = string.Join(",", orderNums);
            foreach (var l in s.lines.Where(l => orderNums.Contains(l.OrderNum) && l.Status != Constants.LINE_STATUS_COMPLETE).ToList())
            {
                l.LinkedOrderNums = group;
                s.Update(l);
            }
        });
    }
}
