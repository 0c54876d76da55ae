/*
 * Connects a trading platform to an exchange account and keeps a local picture of it: balances per
 * currency, open orders, open positions and mark prices. Connect loads each supported currency's
 * account summary, open orders and positions, builds one account message from them and then
 * subscribes to private channels. From then on, pushed user changes, portfolio updates and tickers
 * keep the dictionaries current and are turned into platform messages. A ten-second timer
 * refreshes cross rates for balance totals, and a background loop re-polls known positions. Order
 * requests, position closes and trade, deposit, withdrawal and funding reports are forwarded to
 * the client and its results are mapped to platform results.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.VendorAPI.Deribit;
using System;

namespace DeribitVendor
{
    /// <summary>
    /// Extends the market-data vendor with trading. The dictionaries below are the only local state
    /// and are filled in Connect before any handler output depends on them. Each handler and poller
    /// writes to them without locking, so they are shared by the client's callbacks, the timer
    /// thread and the polling task.
    /// </summary>
    internal class DeribitTradingVendor : DeribitMarketDataVendor
    {
        /// <summary>
        /// Open orders keyed by order id. Entries are added for open, untriggered and filled states
        /// and removed on reject, cancel, trigger, or when a trade arrives for an order already
        /// marked filled.
        /// </summary>
        private readonly Dictionary<string, DeribitOrder> openOrders;
        /// <summary>
        /// Open positions keyed by instrument name, which is also used as the platform position id.
        /// Connect and OnUserChanges drop entries whose size or direction is zero.
        /// </summary>
        private readonly Dictionary<string, DeribitPosition> openPositions;
        /// <summary>
        /// Account summaries keyed by the currency string the exchange returns. CreateAccount reads
        /// the BTC entry, and OnPortfolio matches portfolio updates by the same currency key.
        /// </summary>
        private readonly Dictionary<string, DeribitAccountSummary> accountSummaries;
        /// <summary>
        /// Latest mark price per instrument name, written by OnTicker. CalculatePnL looks it up by
        /// position id, which works because positions use the instrument name as their id.
        /// </summary>
        protected Dictionary<string, double> markPrices;
        /// <summary>
        /// Created in Connect and cancelled in Disconnect; the polling task started in OnConnected
        /// watches it, so Connect must run before OnConnected.
        /// </summary>
        private CancellationTokenSource cancellationTokenSource;
        private readonly DeribitClient client;
        private MessageAccount account;
        /// <summary>
        /// Created stopped in the constructor, started by OnConnected, and stopped and disposed by
        /// Disconnect.
        /// </summary>
        private readonly Timer timer;
        private readonly CrossRateCache crossRateCache;

        /// <summary>
        /// Registers the three push handlers with the client at construction, so they are attached
        /// before Connect subscribes to private channels. The timer is created with an infinite due
        /// time and period, so it does not fire until OnConnected changes it.
        /// </summary>
        public DeribitTradingVendor(DeribitClient q) : base(q)
        {
            this.client = q;
            this.client.Subscribe(this.OnUserChanges);
            this.client.Subscribe(this.OnPortfolio);
            this.client.Subscribe(this.OnTicker);

            this.timer = new Timer(this.UpdateCrossRates, null, Timeout.Infinite, Timeout.Infinite);
            this.crossRateCache = new CrossRateCache();
            this.accountSummaries = new Dictionary<string, DeribitAccountSummary>();
            this.openOrders = new Dictionary<string, DeribitOrder>();
            this.openPositions = new Dictionary<string, DeribitPosition>();
            this.markPrices = new Dictionary<string, double>();
        }

        /// <summary>
        /// Builds the trading state only after the base market-data connection succeeds. The
        /// supported currencies are processed in turn, and the first failure returns at once;
        /// entries already stored for earlier currencies stay in the dictionaries. The returned
        /// message falls back to a per-currency text when the client reports no error object.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var connectResult = base.Connect(connectRequestParameters);
            if (connectResult.State != ConnectionState.Success)
                return connectResult;

            // The caller's token drives the startup requests, while the new source is the one
            // later watched by the polling loop and cancelled by Disconnect.
            var cancellationToken = connectRequestParameters.CancellationToken;
            this.cancellationTokenSource = new CancellationTokenSource();

            foreach (var currency in DeribitConsts.SupportedCurrencies)
            {
                var currencyName = currency.GetEnumMember();
                var accountSummary = this.client.GetAccountSummary(cancellationToken, currency, true, out var balancesError);
                // A null summary without an error also fails the connection, because CreateAccount
                // and the balance methods need a summary for every currency.
                if (balancesError != null || accountSummary == null)
                {
                    return ConnectionResult.CreateFail(balancesError?.Message ?? Messages.GetAccountInfoError + currencyName + Messages.CurrencyErrorSuffix, null);
                }

                this.accountSummaries[accountSummary.Currency] = accountSummary;

                var orders = this.client.GetOpenOrders(cancellationToken, currency, out var ordersError);
                if (ordersError != null)
                {
                    return ConnectionResult.CreateFail(ordersError?.Message ?? Messages.GetOpenOrdersError + currencyName + Messages.CurrencyErrorSuffix, null);
                }

                // A null order list with no error means no open orders for that currency and is
                // not a failure.
                if (orders != null)
                {
                    foreach (var openOrder in orders)
                    {
                        this.openOrders[openOrder.OrderId] = openOrder;
                    }
                }

                var positions = this.client.GetPositions(cancellationToken, currency, out var positionError);
                if (positionError != null)
                {
                    return ConnectionResult.CreateFail(positionError?.Message ?? Messages.GetOpenPositionsError + currencyName + Messages.CurrencyErrorSuffix, null);
                }

                if (positions != null)
                {
                    foreach (var openPosition in positions)
                    {
                        // Positions reported with zero direction are flat and are not cached,
                        // which also keeps the polling loop from starting when there is nothing to
                        // track.
                        if (openPosition.Direction != DeribitDirection.Zero)
                        {
                            this.openPositions[openPosition.InstrumentName] = openPosition;
                        }
                    }
                }
            }

            // The account is built once, after all currencies are loaded, so it holds info items
            // for every currency and counters that match the loaded orders and positions.
            this.account = this.CreateAccount(this.accountSummaries.Values);
            this.client.SubscribePrivateChannels();
            // Cancellation is checked only after the private channels are subscribed, so a
            // cancelled connect still leaves those subscriptions in place.
            if (cancellationToken.IsCancellationRequested)
                return ConnectionResult.CreateCancelled(Messages.RequestComplitedSucessfully);

            // One synchronous cross-rate refresh, so the first balances pushed after connect can
            // already carry USD and BTC totals.
            this.UpdateCrossRates(null);
            return ConnectionResult.CreateSuccess(Messages.RequestComplitedSucessfully, null);
        }

        /// <summary>
        /// Teardown order matters: cancelling the source first ends the polling loop, then the
        /// timer is stopped before it is disposed so no new refresh starts, and the handlers are
        /// detached before the base connection is closed.
        /// </summary>
        public override void Disconnect()
        {
            this.cancellationTokenSource?.Cancel();

            if (this.timer != null)
            {
                this.timer.Change(Timeout.Infinite, Timeout.Infinite);
                this.timer.Dispose();
            }

            if (this.client != null)
            {
                this.client.Unsubscribe(this.OnUserChanges);
                this.client.Unsubscribe(this.OnPortfolio);
                this.client.Unsubscribe(this.OnTicker);
                this.client.UnsubscribePrivateChannels();
            }

            base.Disconnect();
        }

        /// <summary>
        /// Called after a successful connect. A zero due time fires the first timer refresh
        /// immediately, then every ten seconds, and polling runs on a separate task so this method
        /// returns at once.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            base.OnConnected(token);

            this.timer.Change(TimeSpan.Zero, TimeSpan.FromSeconds(10));
            Task.Factory.StartNew(this.StartPositionsPolling);
        }

        /// <summary>
        /// Adds this vendor's trading feature flags to the base rules; margin price and quantity
        /// calculation are reported as off, the rest as on.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var rules = base.GetRules(token);
            rules.Add(new MessageRule{Name = Messages.UseAccountUsersInfo, Value = true});
            rules.Add(new MessageRule{Name = Messages.AvaliableMarginPricesCalculation, Value = false});
            rules.Add(new MessageRule{Name = Messages.AvaliableMarginQtyCalculation, Value = false});
            rules.Add(new MessageRule{Name = Messages.ReduceOnlyFeature, Value = true});
            rules.Add(new MessageRule{Name = Messages.OnAndOffLimitFeatureForMarketOTO, Value = true});
            rules.Add(new MessageRule{Name = Messages.OnAndOffLimitFeatureForStopOTO, Value = true});
            rules.Add(new MessageRule{Name = Messages.CryptoValueFeature, Value = true});
            return rules;
        }

        /// <summary>
        /// Returns the single account built in Connect; before Connect has run the list holds a
        /// null entry.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return new List<MessageAccount> { this.account };
        }

        /// <summary>
        /// Builds one balance message per cached account summary, using whatever cross rates the
        /// cache holds at the moment of the call.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            var result = new List<MessageCryptoAssetBalances>();
            foreach (var accountSummary in this.accountSummaries.Values)
            {
                if (this.TryCreateBalances(accountSummary, out var balance))
                {
                    result.Add(balance);
                }
            }

            return result;
        }

        /// <summary>
        /// Uses inverse-contract PnL when a mark price is known for the position id; otherwise the
        /// base calculation is used. The result is in the symbol's product asset.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!this.markPrices.TryGetValue(parameters.PositionId, out var markPrice))
            {
                return base.CalculatePnL(parameters);
            }

            return new PnL
            {
                GrossPnL = new PnLItem
                {
                    AssetID = parameters.Symbol.Product.Id,
                    Value = this.CalculateInversePnL(parameters.OpenPrice, markPrice, parameters.Quantity, parameters.Side)
                }
            };
        }

        /// <summary>
        /// Reports every cached order, which includes filled orders still waiting for their trade
        /// to arrive in OnUserChanges.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var orders = new List<MessageOpenOrder>();
            foreach (var item in this.openOrders.Values)
            {
                orders.Add(this.CreateOpenOrder(item));
            }

            return orders;
        }

        /// <summary>
        /// Flat positions are filtered again here, because the polling loop can store an updated
        /// position whose direction has become zero.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var positions = new List<MessageOpenPosition>();
            foreach (var item in this.openPositions.Values)
            {
                if (item.Direction != DeribitDirection.Zero)
                {
                    positions.Add(this.CreateOpenPosition(item));
                }
            }

            return positions;
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            // Orders placed from the platform start with reduceOnly false; an additional parameter
            // with the reduce-only key can still switch it on inside place_order.
            return this.place_order(parameters, false);
        }

        /// <summary>
        /// Edits an order known to the local cache. The result starts as a generic request error,
        /// and that value is what comes back when the edit returns false without an error object.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, Messages.RequestError);
            // Post-only and reduce-only default to false when the request does not carry those
            // additional parameters.
            var postOnly = parameters.AdditionalParameters.GetValueOrDefault(false, Messages.PostOnlyKey);
            var reduceOnly = parameters.AdditionalParameters.GetValueOrDefault(false, Messages.ReduceOnlyKey);
            try
            {
                // Orders not in the cache are refused before any request is sent, so an order
                // placed elsewhere and not yet pushed to this vendor cannot be modified.
                if (!this.openOrders.TryGetValue(parameters.OrderId, out var order))
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, Messages.NoSuchOrder + parameters.OrderId);
                    return result;
                }

                // The time-in-force cannot be edited: the requested value is compared with the
                // cached order's converted value and any difference is refused without calling the
                // client.
                if (parameters.TimeInForce != DeribitConverter.Convert(order.TIF))
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, Messages.TIFCanNotBeChanged);
                    return result;
                }
                
                var modifyResult = this.client.EditOrder(parameters.CancellationToken, parameters.OrderId, parameters.Quantity, parameters.Price, parameters.TriggerPrice, postOnly, reduceOnly, out var modifyError);
                if (modifyResult)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                }
                else if (modifyError != null)
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, modifyError?.Message);
                }
                
                return result;
            }
            catch (Exception ex)
            {
                // The message is taken from the deepest of up to two nested inner exceptions,
                // falling back to the outer message; the same pattern is used by every trading
                // call in this class.
                result = TradingOperationResult.CreateError(parameters.RequestId, ex.InnerException?.InnerException?.Message ?? ex.InnerException?.Message ?? ex.Message);
                return result;
            }
        }
        
        /// <summary>
        /// Cancels one order by id without checking the local cache; the cache entry is removed
        /// later, when the cancel arrives through OnUserChanges.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, Messages.RequestError);
            try
            {
                var cancelResult = this.client.CancelOrder(parameters.CancellationToken, parameters.OrderId, out var cancelError);
                if (cancelResult)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                }
                else if (cancelError != null)
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, cancelError?.Message);                
                }
                
                return result;
            }
            catch (Exception ex)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, ex.InnerException?.InnerException?.Message ?? ex.InnerException?.Message ?? ex.Message);
                return result;
            }
        }

        /// <summary>
        /// A close for the full position quantity uses the exchange's close-position call on the
        /// symbol id. Any other quantity is sent as an opposite-side market order with
        /// immediate-or-cancel and reduce-only, so it can shrink the position but not reverse it.
        /// For example, closing 300 of a 1000 buy position places a 300 sell market order.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, Messages.RequestError);
            try
            {
                if (parameters.Position.Quantity == parameters.CloseQuantity)
                {
                    var closeResult = this.client.ClosePosition(parameters.CancellationToken, parameters.Position.Symbol.Id, out var error);
                    if (closeResult)
                    {
                        result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                    }
                    else if (error != null)
                    {
                        result = TradingOperationResult.CreateError(parameters.RequestId, error?.Message);
                    }
                    
                    return result;
                }
                else
                {	
                    // The request id is not copied into these order parameters, so place_order
                    // builds its result with the default request id of the new object.
                    var orderParameters = new PlaceOrderRequestParameters
                    {
                        Symbol = parameters.Position.Symbol,
                        Account = parameters.Position.Account,
                        CancellationToken = parameters.CancellationToken,
                        OrderTypeId = OrderType.Market,
                        Quantity = parameters.CloseQuantity,
                        Side = parameters.Position.Side == Side.Buy ? Side.Sell : Side.Buy,
                        TimeInForce = TimeInForce.IOC
                    };
                    
                    return this.place_order(orderParameters, true);
                }
            }
            catch (Exception ex)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, ex.InnerException?.InnerException?.Message ?? ex.InnerException?.Message ?? ex.Message);
                return result;
            }
        }

        /// <summary>
        /// Translates platform order parameters into a client place-order call. The additional
        /// parameters are scanned once, and a later entry with the same key overrides an earlier
        /// one and the reduceOnly argument. The trigger value is read from the selected item's
        /// value and cast to the trigger enum; if no trigger parameter is present, no trigger type
        /// is sent.
        /// </summary>
        public TradingOperationResult place_order(PlaceOrderRequestParameters parameters, bool reduceOnly = false)
        {
            var result = TradingOperationResult.CreateError(parameters.RequestId, Messages.RequestError);
            var postOnly = false;
            var trigger = DeribitTriggerType.None;
            foreach(var additionalParameter in parameters.AdditionalParameters)
            {
                if (additionalParameter.Name.Equals(Messages.PostOnlyKey))
                {
                    postOnly = (bool)additionalParameter.Value;
                }
                else if (additionalParameter.Name.Equals(Messages.ReduceOnlyKey))
                {
                    reduceOnly = (bool)additionalParameter.Value;
                }
                else if (additionalParameter.Name.Equals(Messages.TriggerKey))
                {
                    trigger = (DeribitTriggerType)((SelectItem)additionalParameter.Value).Value;
                }
            }
            try
            {
                var placeOrderResult = this.client.PlaceOrder(parameters.CancellationToken, parameters.Symbol.Id, parameters.Quantity, DeribitConverter.Convert(parameters.Side), DeribitConverter.Convert(parameters.OrderType), DeribitConverter.Convert(parameters.TimeInForce), parameters.Price, parameters.TriggerPrice, postOnly, reduceOnly, trigger, parameters.Comment, out var error);
                // Success only means the exchange accepted the request; the order itself reaches
                // the platform later through OnUserChanges.
                if (placeOrderResult)
                {
                    result = TradingOperationResult.CreateSuccess(parameters.RequestId, null);
                }
                else if (error != null)
                {
                    result = TradingOperationResult.CreateError(parameters.RequestId, error?.Message);
                }
                
                return result;
            }
            catch (Exception ex)
            {
                result = TradingOperationResult.CreateError(parameters.RequestId, ex.InnerException?.InnerException?.Message ?? ex.InnerException?.Message ?? ex.Message);
                return result;
            }
        }

        /// <summary>
        /// Cancels every order on one instrument. Nothing is returned to the caller, so a failure,
        /// whether from the client or from an exception, is reported only by pushing a refuse deal
        /// ticket in the finally block.
        /// </summary>
        private void cancel_order(string symbolId, long requestId, CancellationToken token)
        {
            var result = TradingOperationResult.CreateError(requestId, Messages.RequestError);
            try
            {
                var cancelResult = this.client.CancelAllByInstrument(token, symbolId, out var error);
                if (cancelResult)
                {
                    result = TradingOperationResult.CreateSuccess(requestId, null);
                }
                else if (error != null)
                {
                    result = TradingOperationResult.CreateError(requestId, error?.Message);
                }
            }
            catch (Exception ex)
            {
                result = TradingOperationResult.CreateError(requestId, ex.InnerException?.InnerException?.Message ?? ex.InnerException?.Message ?? ex.Message);
            }
            finally
            {
                if (result.Status == TradingOperationResultStatus.Failure)
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(result.Message));
                }
            }
        }

        /// <summary>
        /// Allows the platform to keep trade history in local storage.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new TradesHistoryMetadata
            {
                AllowLocalStorage = true
            };
        }

        /// <summary>
        /// The report ids declared here are the values matched in GenerateReport, so a new report
        /// type needs a matching case there. Only the trades report asks for a symbol; the other
        /// three need just a date range.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return new List<MessageReportType>
            {
                new MessageReportType
                {
                    Id = 10,
                    Name = Messages.Trades,
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemSymbol(Messages.Symbol),
                        new SettingItemDateTime(Messages.From),
                        new SettingItemDateTime(Messages.To)
                    }
                },
                new MessageReportType
                {
                    Id = 20,
                    Name = Messages.Deposits,
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemDateTime(Messages.From),
                        new SettingItemDateTime(Messages.To)
                    }
                },
                new MessageReportType
                {
                    Id = 30,
                    Name = Messages.Withdrawals,
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemDateTime(Messages.From),
                        new SettingItemDateTime(Messages.To)
                    }
                },
                new MessageReportType
                {
                    Id = 40,
                    Name = Messages.FundingHistory,
                    Parameters = new List<SettingItem>
                    {
                        new SettingItemDateTime(Messages.From),
                        new SettingItemDateTime(Messages.To)
                    }
                }
            };
        }

        /// <summary>
        /// Id 10 selects the paged trades report for one instrument; ids 20, 30 and 40 select the
        /// date-range reports by type. An unknown id returns null.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            switch (reportRequestParameters.ReportType.Id)
            {
                case 10:
                    return this.reports(reportRequestParameters);
                case 20:
                    return this.reports(reportRequestParameters, DeribitReportType.Deposits);
                case 30:
                    return this.reports(reportRequestParameters, DeribitReportType.Withdrawals);
                case 40:
                    return this.reports(reportRequestParameters, DeribitReportType.Funding);
                default:
                    return null;
            }
        }

        /// <summary>
        /// Builds the trades report for one instrument between two dates converted from the
        /// selected time zone to UTC. The columns added here must stay in the same order as the
        /// cells added per trade below.
        /// </summary>
        private Report reports(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            report.AddColumn(Messages.Symbol, ComparingType.String);
            report.AddColumn(Messages.OrderID, ComparingType.String);
            report.AddColumn(Messages.TradeID, ComparingType.String);
            report.AddColumn(Messages.TradeSeq, ComparingType.String);
            report.AddColumn(Messages.Price, ComparingType.Double);
            report.AddColumn(Messages.IndexPrice, ComparingType.Double);
            report.AddColumn(Messages.Side, ComparingType.String);
            report.AddColumn(Messages.OrderType, ComparingType.String);
            report.AddColumn(Messages.Liquidation, ComparingType.String);
            report.AddColumn(Messages.Liquidity, ComparingType.String);
            report.AddColumn(Messages.Fee, ComparingType.Double);
            report.AddColumn(Messages.Amount, ComparingType.Double);
            report.AddColumn(Messages.State, ComparingType.String);
            report.AddColumn(Messages.ReduceOnly, ComparingType.String);
            report.AddColumn(Messages.SelfTrade, ComparingType.String);
            report.AddColumn(Messages.DateTime, ComparingType.DateTime);
            report.AddColumn(Messages.Label, ComparingType.String);
            report.AddColumn(Messages.OptionImplVolatility, ComparingType.Double);
            report.AddColumn(Messages.UnderlyingPrice, ComparingType.Double);
            string instrument = string.Empty;
            DateTime dateTimeFrom = default;
            DateTime dateTimeTo = default;
            var instrumentSettingItem = reportRequestParameters.ReportType.Settings.GetItemByName(Messages.Symbol);
            if(instrumentSettingItem != null)
            {
                instrument = (instrumentSettingItem.Value as Symbol)?.Id;
            }
            var symbolsSettingItem = reportRequestParameters.ReportType.Settings.GetItemByName(Messages.From);
            if (symbolsSettingItem != null)
            {
                dateTimeFrom = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)symbolsSettingItem.Value);
            }
            var closdeOrdersSettingItem = reportRequestParameters.ReportType.Settings.GetItemByName(Messages.To);
            if (closdeOrdersSettingItem != null)
            {
                dateTimeTo = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)closdeOrdersSettingItem.Value);
            }
            // A missing symbol or date returns the report with columns but no rows, as does a
            // start date after the end date.
            if (string.IsNullOrEmpty(instrument) || dateTimeFrom == default || dateTimeTo == default)
            {
                return report;
            }

            if (dateTimeFrom > dateTimeTo)
            {
                return report;
            }

            // Pages through trades in ascending time order, up to 1000 per request, with the start
            // of each request moved to the time of the last trade seen. For example, if a page
            // ends with trades at 5000 ms, the next request starts at 5000 ms and the trades
            // already added from that millisecond are skipped by id.
            var tempTime = dateTimeFrom;
            var seenTradeIds = new HashSet<string>();
            long endTimestamp = new DateTimeOffset(dateTimeTo).ToUnixTimeMilliseconds();
            bool hasMore = true;
            while (hasMore)
            {
                long startTimestamp = new DateTimeOffset(tempTime).ToUnixTimeMilliseconds();
                var trades = this.client.GetUserTradesByInstrumentAndTime(reportRequestParameters.CancellationToken, instrument, startTimestamp, endTimestamp, 1000, true, DeribitSorting.Asc, out var tradesError);
                // On an error the loop stops and the rows gathered so far are still returned,
                // after a refuse deal ticket is pushed.
                if (tradesError != null)
                {
                    this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(tradesError?.Message ?? Messages.CanNotGetTradesHistor));
                    break;
                }

                var added = 0;
                foreach (var trade in trades.Trades)
                {
                    // Trades on the starting millisecond may already be in the report from the
                    // previous page.
                    if (!seenTradeIds.Add(Convert.ToString(trade.TradeId)))
                    {
                        continue;
                    }
                    added++;
                    var row = new ReportRow();
                    var tradeDateTime = DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).UtcDateTime;
                    row.AddCell(trade.InstrumentName);
                    row.AddCell(trade.OrderId);
                    row.AddCell(trade.TradeId);
                    row.AddCell(trade.TradeSequence.ToString());
                    row.AddCell((double)trade.Price, new PriceFormattingDescription((double)trade.Price, trade.InstrumentName));
                    row.AddCell((double)trade.IndexPrice, new PriceFormattingDescription((double)trade.IndexPrice, trade.InstrumentName));
                    row.AddCell(trade.Direction.GetEnumMember());
                    row.AddCell(trade.OrderType.GetEnumMember());
                    row.AddCell(trade.Liquidation != null ? trade.Liquidation : string.Empty);
                    row.AddCell(trade.Liquidity != null ? trade.Liquidity : string.Empty);
                    row.AddCell((double)trade.Fee, new AssetFormattingDescription(trade.FeeCurrency, (double)trade.Fee, true));
                    row.AddCell((double)trade.Amount, new VolumeFormattingDescription((double)trade.Amount, trade.InstrumentName));
                    row.AddCell(trade.State.GetEnumMember());
                    row.AddCell(trade.ReduceOnly);
                    row.AddCell(trade.SelfTrade);
                    row.AddCell(tradeDateTime, new DateTimeFormattingDescription(tradeDateTime));
                    row.AddCell(trade.Label != null ? trade.Label : string.Empty);
                    row.AddCell((double)trade.OptionImpliedVolatility, new PriceFormattingDescription((double)trade.OptionImpliedVolatility, trade.InstrumentName));
                    row.AddCell((double)trade.UnderlyingPrice, new PriceFormattingDescription((double)trade.UnderlyingPrice, trade.InstrumentName));
                    report.Rows.Add(row);
                    // The cursor follows the last added trade; because pages are sorted ascending
                    // this is the latest time seen so far.
                    tempTime = tradeDateTime;
                }

                // A page with nothing new moves the cursor past its millisecond.
                if (added == 0)
                {
                    tempTime = tempTime.AddMilliseconds(1);
                }

                // The exchange's has-more flag is the only exit besides an error, so the
                // one-millisecond step above is what keeps a page made of already-seen trades from
                // being requested forever.
                hasMore = trades.HasMore;
            }
            return report;
        }

        /// <summary>
        /// Builds deposit, withdrawal or funding reports through the matching report object.
        /// Missing or reversed dates return an empty report; on a client error a refuse deal ticket
        /// is pushed and the empty report is returned instead of the partial result.
        /// </summary>
        private Report reports(ReportRequestParameters reportRequestParameters, DeribitReportType reportType)
        {
            var report = new Report();
            DateTime dateTimeFrom = default;
            DateTime dateTimeTo = default;
            var symbolsSettingItem = reportRequestParameters.ReportType.Settings.GetItemByName(Messages.From);
            if (symbolsSettingItem != null)
            {
                dateTimeFrom = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)symbolsSettingItem.Value);
            }
            var closdeOrdersSettingItem = reportRequestParameters.ReportType.Settings.GetItemByName(Messages.To);
            if (closdeOrdersSettingItem != null)
            {
                dateTimeTo = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC((DateTime)closdeOrdersSettingItem.Value);
            }
            if (dateTimeFrom == default || dateTimeTo == default)
            {
                return report;
            }

            if (dateTimeFrom > dateTimeTo)
            {
                return report;
            }

            IDeribitReport deribitReport;
            switch (reportType)
            {
                case DeribitReportType.Deposits: deribitReport = new DeribitDepositsReport(this.client); break;
                case DeribitReportType.Withdrawals: deribitReport = new DeribitWithdrawalsReport(this.client); break;
                case DeribitReportType.Funding: deribitReport = new DeribitFundingReport(this.client); break;
                default: return new Report();
            }
            var result = deribitReport.Wait(reportRequestParameters.CancellationToken, dateTimeFrom, dateTimeTo, out var error);
            if(error != null)
            {
                this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(error?.Message ?? Messages.ReportGenerationError));
            }
            else
            {
                return result;
            }
            return report;
        }

        /// <summary>
        /// Applies one batch of private-channel changes in a fixed order: orders, then positions,
        /// then trades. Trades come last so they can close orders that this same batch marked as
        /// filled.
        /// </summary>
        private void OnUserChanges(DeribitUserChanges changes)
        {
            if (changes.HasOrders)
            {
                foreach (var order in changes.Orders)
                {
                    MessageOpenOrder updateOrderMessage = null;
                    MessageCloseOrder closeOrderMessage = null;
                    MessageOrderHistory messageOrderHistory = null;
                    // Filled orders stay in the cache as open orders so that the trade handler
                    // below can find them and push the close. Rejected, cancelled and triggered
                    // orders are closed at once, and still get a history entry built from their
                    // final state. Any other state produces no message and leaves the cache
                    // unchanged.
                    switch (order.OrderState)
                    {
                        case DeribitOrderState.Open:
                        case DeribitOrderState.Untriggered:
                            updateOrderMessage = this.CreateOpenOrder(order);
                            messageOrderHistory = this.CreateOrderHistory(updateOrderMessage);
                            this.openOrders[order.OrderId] = order;
                            break;
                        case DeribitOrderState.Filled:
                            updateOrderMessage = this.CreateOpenOrder(order);
                            messageOrderHistory = this.CreateOrderHistory(updateOrderMessage);
                            this.openOrders[order.OrderId] = order;
                            break;
                        case DeribitOrderState.Rejected:
                        case DeribitOrderState.Cancelled:
                        case DeribitOrderState.Triggered:
                            closeOrderMessage = this.CreateCloseOrder(order);
                            var closedOrder = this.CreateOpenOrder(order);
                            messageOrderHistory = this.CreateOrderHistory(closedOrder);
                            this.openOrders.Remove(order.OrderId);
                            break;
                    }

                    // For each order the update is pushed before the close, and the history entry
                    // last.
                    if (updateOrderMessage != null)
                    {
                        this.PushMessage(updateOrderMessage);
                    }

                    if (closeOrderMessage != null)
                    {
                        this.PushMessage(closeOrderMessage);
                    }

                    if(messageOrderHistory != null)
                    {
                        this.PushMessage(messageOrderHistory);
                    }
                }
            }

            if (changes.HasPositions)
            {
                foreach (var position in changes.Positions)
                {
                    // A size of zero removes the position and pushes a close. Otherwise the update
                    // is pushed and the cache entry is replaced.
                    if (position.Size == decimal.Zero)
                    {
                        this.openPositions.Remove(position.InstrumentName);
                        this.PushMessage(this.CreateClosePosition(position));
                    }
                    else
                    {
                        this.PushMessage(this.CreateOpenPosition(position));
                        this.openPositions[position.InstrumentName] = position;
                    }
                }
            }
            
            if (changes.HasTrades)
            {
                foreach (var trade in changes.Trades)
                {
                    MessageCloseOrder closeOrderMessage = null;
                    // Each trade is pushed, and if its order is cached in the filled state, a
                    // close for that order follows and the cache entry is dropped. If the trade
                    // arrives before the order is marked filled, the order stays cached.
                    var tradeMessage = this.CreateTrade(trade);
                    if (this.openOrders.TryGetValue(trade.OrderId, out var order))
                    {
                        if (order.OrderState == DeribitOrderState.Filled)
                        {
                            closeOrderMessage = this.CreateCloseOrder(order);
                            this.openOrders.Remove(order.OrderId);
                        }
                    }

                    if (tradeMessage != null)
                    {
                        this.PushMessage(tradeMessage);
                    }

                    if (closeOrderMessage != null)
                    {
                        this.PushMessage(closeOrderMessage);
                    }
                }
            }
        }

        /// <summary>
        /// Refreshes margin figures on the matching currency summary and pushes its balances, then
        /// refreshes the account counters and that currency's info items and pushes the whole
        /// account. An update for an unknown currency skips the balance step but still refreshes
        /// the account.
        /// </summary>
        private void OnPortfolio(DeribitPortfolio portfolio)
        {
            if (this.accountSummaries.TryGetValue(portfolio.Currency, out var accountSummary))
            {
                accountSummary.UpdateMargin(portfolio);
                if (this.TryCreateBalances(accountSummary, out var balance))
                {
                    this.PushMessage(balance);
                }
            }
            
            this.UpdateCounters(this.account, false);
            this.UpdateAccountInfo(this.account, portfolio, false);
            this.PushMessage(this.account);
        }

        /// <summary>
        /// Only the mark price is kept; it feeds CalculatePnL.
        /// </summary>
        private void OnTicker(DeribitTicker ticker)
        {
            this.markPrices[ticker.InstrumentName] = (double)ticker.MarkPrice;
        }

        /// <summary>
        /// Re-fetches positions per currency while the source is not cancelled and refreshes only
        /// instruments already in the cache; positions for new instruments are ignored here and
        /// come from OnUserChanges. The loop ends as soon as the cache is empty or a request
        /// returns an error, and it is started only from OnConnected. Exceptions are logged and the
        /// loop continues.
        /// </summary>
        private void PollPositions(CancellationTokenSource tokenSource)
        {
            while (!tokenSource.IsCancellationRequested)
            {
                try
                {
                    if (this.openPositions.Count == 0)
                    {
                        break;
                    }
                    foreach (var currency in DeribitConsts.SupportedCurrencies)
                    {
                        // Each request gets its own two-second timeout, and a null result is
                        // treated as an empty list.
                        var positions = this.client.GetPositions(new CancellationTokenSource(2000).Token, currency, out var error) ?? new DeribitPosition[0];
                        if (error != null)
                        {
                            return;
                        }

                        foreach (var position in positions)
                        {
                            if (this.openPositions.ContainsKey(position.InstrumentName))
                            {
                                this.openPositions[position.InstrumentName] = position;
                                // The cache keeps the new value even when it is flat, but only
                                // non-flat positions are pushed; GetPositions filters flat entries
                                // out again.
                                if (position.Direction != DeribitDirection.Zero)
                                {
                                    this.PushMessage(this.CreateOpenPosition(position));
                                }
                            }
                        }

                        // The two-second pause follows every currency request, so one pass over N
                        // currencies takes about 2N seconds plus request time.
                        System.Threading.Thread.Sleep(2000);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error, null);
                }
            }
        }

        /// <summary>
        /// Timer callback, also called once from Connect. For each cross-rate pair it requests a
        /// book summary with a five-second timeout and feeds non-zero mark prices into the cache
        /// under the symbol's product and quoting asset ids. A failed pair is logged and the others
        /// still run; prices for symbols not yet loaded are skipped.
        /// </summary>
        private void UpdateCrossRates(object state)
        {
            try
            {
                foreach (var pair in DeribitConsts.CrossRateSymbols)
                {
                    using (var tokenSource = new CancellationTokenSource(TimeSpan.FromSeconds(5)))
                    {
                        var prices = this.client.GetBookSummaryByInstrument(pair.Value, tokenSource.Token, out var error);
                        if (error != null)
                        {
                            Core.Instance.Loggers.Log(Messages.LoadCrossRatePriceError + error.Message, LoggingLevel.Error, Messages.DeribitConnectorName);
                        }
                        else
                        {
                            foreach (var price in prices)
                            {
                                if (this.symbols.TryGetValue(pair.Value, out var symbol) && price.MarkPrice != decimal.Zero)
                                {
                                    this.crossRateCache.ProcessPrice(symbol.ProductAssetId, symbol.QuotingCurrencyAssetID, (double)price.MarkPrice);
                                }
                            }
                        }
                    }
                }
                
                // Update available balances for all assets, because those balances have been changed in USD and BTC
                foreach (var accountSummary in this.accountSummaries.Values)
                {
                    if (this.TryCreateBalances(accountSummary, out var balance))
                    {
                        this.PushMessage(balance);
                        
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, Messages.LoadOrderAccountOrdersError, LoggingLevel.Error, Messages.DeribitConnectorName);
            }
        }

        /// <summary>
        /// Uses the BTC summary as the main one for the account id, name, asset and balance, so
        /// Connect must have loaded BTC before this runs. Counters are added first, then one group
        /// of info items per summary, each summary passed where a portfolio is expected.
        /// </summary>
        private MessageAccount CreateAccount(IEnumerable<DeribitAccountSummary> summaries)
        {
            var mainSummary = this.accountSummaries[DeribitCurrency.BTC.GetEnumMember()];

            var result = new MessageCryptoAccount
            {
                AccountId = mainSummary.Id,
                AccountName = mainSummary.UserName,
                AssetId = this.assets[mainSummary.Currency].Currency,
                Balance = (double)mainSummary.Balance,
                NettingType = NettingType.OneWay,
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
            };
            this.UpdateCounters(result, true);
            foreach (var item in summaries)
            {
                this.UpdateAccountInfo(result, item, true);
            }
            return result;
        }

        /// <summary>
        /// Maps an exchange order to a platform open order. A missing price becomes NaN and a stop
        /// price that is not positive gives a NaN trigger price. Quantities are taken as absolute
        /// values, and the update time comes from unix milliseconds. The post-only, reduce-only and
        /// trigger info items are added only when the symbol is known and the order settings for
        /// its symbol type, order type and time-in-force enable that item.
        /// </summary>
        private MessageOpenOrder CreateOpenOrder(DeribitOrder order)
        {
            var resultOrder = new MessageOpenOrder(order.InstrumentName)
            {
                AccountId = this.account.AccountId,
                OrderId = order.OrderId,
                Comment = order.Label,
                Price = order.Price.HasValue ? (double)order.Price.Value : double.NaN,
                Side = DeribitConverter.Convert(order.Direction),
                Status = DeribitConverter.Convert(order),
                TimeInForce = DeribitConverter.Convert(order.TIF),
                TotalQuantity = (double)Math.Abs(order.Amount),
                FilledQuantity = (double)Math.Abs(order.FilledAmount),
                OriginalStatus = order.OrderState.GetEnumMember(),
                OrderTypeId = DeribitConverter.Convert(order.OrderType),
                TriggerPrice = order.StopPrice > decimal.Zero ? (double)order.StopPrice : double.NaN,
                LastUpdateTime = DateTimeOffset.FromUnixTimeMilliseconds(order.LastUpdateTimestamp).DateTime,
                AdditionalInfoItems = new List<AdditionalInfoItem>()
            };

            var resultMessage = resultOrder;
            if (this.symbols.TryGetValue(order.InstrumentName, out var symbol))
            {
                var symbolInfos = DeribitOrderSettings.GetOrderSettings(symbol.SymbolType, resultMessage.OrderTypeId, resultMessage.TimeInForce, false);
                var postOnlySetting = symbolInfos.GetItemByName(Messages.PostOnlyKey);
                if (postOnlySetting != null && postOnlySetting.Enabled)
                {
                    resultMessage.AdditionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = Messages.PostOnlyKey,
                        NameKey = loc._(postOnlySetting.Text, null, Messages.Settings),
                        Value = order.PostOnly
                    });
                }
                var reduceOnlySetting = symbolInfos.GetItemByName(Messages.ReduceOnlyKey);
                if (reduceOnlySetting != null && reduceOnlySetting.Enabled)
                {
                    resultMessage.AdditionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = Messages.ReduceOnlyKey,
                        NameKey = loc._(reduceOnlySetting.Text, null, Messages.Settings),
                        Value = order.ReduceOnly
                    });
                }

                var triggerSetting = symbolInfos.GetItemByName(Messages.TriggerKey);
                if (triggerSetting != null && triggerSetting.Enabled)
                {
                    resultMessage.AdditionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = Messages.TriggerKey,
                        NameKey = loc._(triggerSetting.Text, null, Messages.Settings),
                        Value = order.TriggerType.GetEnumMember()
                    });
                }
            }
            return resultMessage;
        }

        private MessageCloseOrder CreateCloseOrder(DeribitOrder order)
        {
            return new MessageCloseOrder
            {
                OrderId = order.OrderId
            };
        }

        /// <summary>
        /// The history message gets a new list holding the same info items, so adding to or
        /// removing from one list does not change the other.
        /// </summary>
        private MessageOrderHistory CreateOrderHistory(MessageOpenOrder openOrder)
        {
            var result = new MessageOrderHistory(openOrder);
            if (openOrder.AdditionalInfoItems != null)
            {
                result.AdditionalInfoItems = new List<AdditionalInfoItem>(openOrder.AdditionalInfoItems);
            }
            return result;
        }

        /// <summary>
        /// The fee is stored negated, so net PnL is gross plus fee. PnL is set only when the trade
        /// carries a positive mark price. For example, a buy of 1000 at 20000 with mark 25000 gives
        /// gross 0.01, and a fee of 0.0005 gives net 0.0095, both in the fee currency.
        /// </summary>
        private MessageTrade CreateTrade(DeribitTrade trade)
        {
            var result = new MessageTrade
            {
                AccountId = this.account.AccountId,
                Comment = trade.Label,
                DateTime = DateTimeOffset.FromUnixTimeMilliseconds(trade.Timestamp).DateTime,
                Fee = new PnLItem
                {
                    AssetID = trade.FeeCurrency,
                    Value = -(double)trade.Fee
                },
                OrderId = trade.OrderId,
                Price = (double)trade.Price,
                Quantity = (double)Math.Abs(trade.Amount),
                TradeId = trade.TradeId,
                Side = DeribitConverter.Convert(trade.Direction),
                SymbolId = trade.InstrumentName,
                PositionId = trade.InstrumentName,
                OrderTypeId = DeribitConverter.Convert(trade.OrderType)
            };

            if (trade.MarkPrice > decimal.Zero)
            {
                result.GrossPnl = new PnLItem
                {
                    AssetID = trade.FeeCurrency,
                    Value = this.CalculateInversePnL(result.Price, (double)trade.MarkPrice, result.Quantity, result.Side)
                };
                result.NetPnl = new PnLItem
                {
                    AssetID = trade.FeeCurrency,
                    Value = result.GrossPnl.Value + result.Fee.Value
                };
            }
            return result;
        }

        /// <summary>
        /// The instrument name is both the symbol and the position id, matching the keys of
        /// openPositions and markPrices. The quantity is the absolute size, and the liquidation
        /// price is set only when the exchange supplies one.
        /// </summary>
        private MessageOpenPosition CreateOpenPosition(DeribitPosition position)
        {
            var result = new MessageOpenPosition(position.InstrumentName)
            {
                AccountId = this.account.AccountId,
                OpenPrice = (double)position.AveragePrice,
                PositionId = position.InstrumentName,
                Quantity = (double)Math.Abs(position.Size),
                Side = DeribitConverter.Convert(position.Direction),
            };

            if (position.EstimatedLiquidationPrice.HasValue)
            {
                result.LiquidationPrice = (double)position.EstimatedLiquidationPrice.Value;
            }
            return result;
        }

        private MessageClosePosition CreateClosePosition(DeribitPosition position)
        {
            return new MessageClosePosition
            {
                PositionId = position.InstrumentName
            };
        }

        /// <summary>
        /// Reserved balance is equity minus available balance; for example equity 2 and available
        /// 1.5 give 0.5. The USD total uses the direct USD rate, else the BTC rate. The result is
        /// true on every path.
        /// </summary>
        private bool TryCreateBalances(DeribitAccountSummary accountSummary, out MessageCryptoAssetBalances balances)
        {
            balances = new MessageCryptoAssetBalances
            {
                AccountId = accountSummary.Id,
                AssetId = accountSummary.Currency,
                AvailableBalance = (double)accountSummary.AvaliableBalance,
                TotalBalance = (double)accountSummary.Equity
            };
            balances.ReservedBalance = (double)(accountSummary.Equity - accountSummary.AvaliableBalance);

            // For example, an ETH summary with equity 10 and an ETH to USD rate of 2000 gives a
            // TotalInUSD of 20000; if no ETH to BTC rate exists but BTC to USD is 40000, the BTC
            // total below becomes 20000 / 40000 = 0.5.
            if (this.crossRateCache.TryGetCrossRate(accountSummary.Currency, "USD", out var rate) || 
                this.crossRateCache.TryGetCrossRate(accountSummary.Currency, "BTC", out rate))
            {
                balances.TotalInUSD = balances.TotalBalance * rate;
            }
            // The rates are tried in the order shown. TotalInBTC is computed from the direct BTC
            // rate, else from TotalInUSD, and is left unset when no rate is found.
            if (this.crossRateCache.TryGetCrossRate(accountSummary.Currency, "BTC", out rate))
            {
                balances.TotalInBTC = balances.TotalBalance * rate;
            }
            else if (this.crossRateCache.TryGetCrossRate("BTC", "USD", out rate))
            {
                balances.TotalInBTC = balances.TotalInUSD / rate;
            }
            return true;
        }

        /// <summary>
        /// Each info item id is the currency followed by a suffix, and each group is keyed by
        /// currency, so one account can carry a separate group for every currency. In create mode
        /// this adds fourteen items for the currency; in update mode it rewrites the value of
        /// existing items in that group, matched by id. Items never created are not added in update
        /// mode.
        /// </summary>
        private void UpdateAccountInfo(MessageAccount messageAccount, DeribitPortfolio portfolio, bool create = false)
        {
            var valueGroupInfo = $"{Messages.CurrencyGroup}{portfolio.Currency}{Messages.Value}";
            var valueIdBalance = $"{portfolio.Currency}{Messages.Balance}";
            var valueIdAvailableBalance = $"{portfolio.Currency}{Messages.AvaliableBalance}";
            var valueIdEquity = $"{portfolio.Currency}{Messages.Equity}";
            var valueIdMarginBlance = $"{portfolio.Currency}{Messages.MarginBalance}";
            var valueIdMaintenanceMargin = $"{portfolio.Currency}{Messages.MaintenanceMargin}";
            var valueIdInitialMargin = $"{portfolio.Currency}{Messages.InitialMargin}";
            var valueIdDeltaTotal = $"{portfolio.Currency}{Messages.DeltaTotal}";
            var valueIdFuturesPL = $"{portfolio.Currency}{Messages.FuturesPL}";
            var valueIdFuturesSessionRpl = $"{portfolio.Currency}{Messages.FuturesSessionRpl}";
            var valueIdFuturesSessionUpl = $"{portfolio.Currency}{Messages.FuturesSessionUpl}";
            var valueIdSessionFunding = $"{portfolio.Currency}{Messages.SessionFunding}";
            var valueIdSessionRpl = $"{portfolio.Currency}{Messages.SessionRpl}";
            var valueIdSessionUpl = $"{portfolio.Currency}{Messages.SessionUpl}";
            var valueIdTotalPL = $"{portfolio.Currency}{Messages.TotalPL}";

            // Every value is formatted with the fee precision of this currency's asset, so the
            // currency must be present in the asset map.
            var futuresFeePrecition = this.assets[portfolio.Currency].FeePrecition;

            if (create)
            {
                var accountAdditionalInfos = new List<AdditionalInfoItem>();
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdBalance,
                    NameKey = Messages.BalanceWithCurency,
                    ToolTipKey = Messages.BalanceHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.Balance, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdAvailableBalance,
                    NameKey = Messages.AvaliableBalancesWithCurency,
                    ToolTipKey = Messages.AvaliableBalancesWithCurency,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.AvaliableBalance, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdEquity,
                    NameKey = Messages.EquityWithCurency,
                    ToolTipKey = Messages.EquityHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.Equity, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdMarginBlance,
                    NameKey = Messages.MarginBalanceWithCurency,
                    ToolTipKey = Messages.MarginBalanceHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.MarginBalance, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdMaintenanceMargin,
                    NameKey = Messages.MaintenanceMarginWithCurency,
                    ToolTipKey = Messages.MaintenanceMarginHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.MaintenanceMargin, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdInitialMargin,
                    NameKey = Messages.CurrentInitMarginWithCurency,
                    ToolTipKey = Messages.InitialMaginHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.InitialMargin, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                // The delta total is labelled in USD rather than in the portfolio currency, both
                // here and in the update branch.
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdDeltaTotal,
                    NameKey = Messages.PortfolioDeltaUSD,
                    ToolTipKey = Messages.PortfolioDeltaHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.DeltaTotal, futuresFeePrecition, Messages.USD),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdFuturesPL,
                    NameKey = Messages.FuturesPLWithCurency,
                    ToolTipKey = Messages.FuturesPLHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.FuturesPL, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdFuturesSessionRpl,
                    NameKey = Messages.FuturesSessionRealisedPLWithCurency,
                    ToolTipKey = Messages.FuturesSessionRealisedPLHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.FuturesSessionRpl, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdFuturesSessionUpl,
                    NameKey = Messages.FuturesSessionUnrealisedPLWithCurency,
                    ToolTipKey = Messages.FuturesSessionUnrealisedPLHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.FuturesSessionUpl, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdSessionFunding,
                    NameKey = Messages.SessionFundingWithCurency,
                    ToolTipKey = Messages.SessionFundingWithCurency,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.SessionFunding, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdSessionRpl,
                    NameKey = Messages.USDSessionRealisedWithCurency,
                    ToolTipKey = Messages.SessionRealisedHint,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.SessionRpl, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdSessionUpl,
                    NameKey = Messages.UDSSessionUnrealisedWithCurency,
                    ToolTipKey = Messages.UDSSessionUnrealisedWithCurency,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.SessionUpl, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                accountAdditionalInfos.Add(new AdditionalInfoItem
                {
                    GroupInfo = valueGroupInfo,
                    Id = valueIdTotalPL,
                    NameKey = Messages.AccountTotalPLwithCurency,
                    ToolTipKey = Messages.AccountTotalPLwithCurency,
                    DataType = ComparingType.Double,
                    Value = DeribitConverter.FormatValue(portfolio.TotalPL, futuresFeePrecition, portfolio.Currency),
                    SortIndex = 280
                });
                messageAccount.AccountAdditionalInfo.AddRange(accountAdditionalInfos);
            }
            else
            {
                // Only items whose group matches this currency are changed, so other currencies'
                // groups and the counter items are left as they are.
                foreach (var item in messageAccount.AccountAdditionalInfo)
                {
                    if (item.GroupInfo.Equals(valueGroupInfo))
                    {
                        if (item.Id.Equals(valueIdBalance))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.Balance, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdAvailableBalance))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.AvaliableBalance, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdEquity))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.Equity, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdMarginBlance))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.MarginBalance, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdMaintenanceMargin))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.MaintenanceMargin, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdInitialMargin))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.InitialMargin, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdDeltaTotal))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.DeltaTotal, futuresFeePrecition, Messages.USD);
                        }
                        else if (item.Id.Equals(valueIdFuturesPL))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.FuturesPL, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdFuturesSessionRpl))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.FuturesSessionRpl, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdFuturesSessionUpl))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.FuturesSessionUpl, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdSessionFunding))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.SessionFunding, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdSessionRpl))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.SessionRpl, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdSessionUpl))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.SessionUpl, futuresFeePrecition, portfolio.Currency);
                        }
                        else if (item.Id.Equals(valueIdTotalPL))
                        {
                            item.Value = DeribitConverter.FormatValue(portfolio.TotalPL, futuresFeePrecition, portfolio.Currency);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the open-orders and open-positions counts on the account. Create mode adds the two
        /// items; update mode rewrites them by id from the current dictionary sizes, so the counts
        /// are only as fresh as the last call.
        /// </summary>
        private void UpdateCounters(MessageAccount messageAccount, bool create = false)
        {
            var isOpenOrdersId = Messages.OpenOrders;
            var isPositionsId = Messages.OpenPositions;
            if (create)
            {
                var accountAdditionalInfos = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        Id = isPositionsId,
                        NameKey = loc.key(Messages.OpenPositionsTitle),
                        GroupInfo = Messages.Other,
                        DataType = ComparingType.Integer,
                        FormatingType = AdditionalInfoItemFormatingType.Number,
                        SortIndex = 10,
                        Value = this.openPositions.Count,
                    },
                    new AdditionalInfoItem
                    {
                        Id = isOpenOrdersId,
                        NameKey = loc.key(Messages.OpenOrdersTitle),
                        GroupInfo = Messages.Other,
                        DataType = ComparingType.Integer,
                        FormatingType = AdditionalInfoItemFormatingType.Number,
                        SortIndex = 10,
                        Value = this.openOrders.Count,
                    }
                };
                messageAccount.AccountAdditionalInfo.AddRange(accountAdditionalInfos);
            }
            else
            {
                foreach (var item in messageAccount.AccountAdditionalInfo)
                {
                    if (item.Id.Equals(isOpenOrdersId))
                    {
                        item.Value = this.openOrders.Count;
                    }
                    else if (item.Id.Equals(isPositionsId))
                    {
                        item.Value = this.openPositions.Count;
                    }
                }
            }
        }

        /// <summary>
        /// Inverse-contract PnL in the base currency: the difference of the reciprocal prices times
        /// quantity, negated for sells. For example, a buy of 1000 at 20000 marked at 25000 gives
        /// (1/20000 - 1/25000) * 1000 = 0.01; the same sell gives -0.01.
        /// </summary>
        private double CalculateInversePnL(double openPrice, double closePrice, double quantity, Side side)
        {
            var calc = (1.0 / openPrice - 1.0 / closePrice) * quantity * (side == Side.Buy ? 1 : -1);
            return calc;
        }

        /// <summary>
        /// Both cancel-all requests cancel every order on the symbol id; the account carried by the
        /// second one is not used. Other requests go to the base vendor.
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters)
        {
            switch (parameters)
            {
                case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolRequest cancelOrdersOnSymbolRequest:
                    this.cancel_order(cancelOrdersOnSymbolRequest.SymbolComplexIdentifier.SymbolId, parameters.RequestId, cancelOrdersOnSymbolRequest.CancellationToken);
                    break;
                case CancelAllOpenOrdersRequests.CancelAllOpenOrdersOnSymbolAndAccountRequest cancelAllOpenOrdersOnSymbolAndAccountRequest:
                    this.cancel_order(cancelAllOpenOrdersOnSymbolAndAccountRequest.SymbolComplexIdentifier.SymbolId, parameters.RequestId, cancelAllOpenOrdersOnSymbolAndAccountRequest.CancellationToken);
                    break;
                default:
                    base.SendCustomRequest(parameters);
                    break;
            }
        }

        /// <summary>
        /// Runs on the task started by OnConnected and passes the source created by the latest
        /// Connect, which Disconnect cancels to end the loop.
        /// </summary>
        private void StartPositionsPolling()
        {
            this.PollPositions(this.cancellationTokenSource);
        }
    }
}
