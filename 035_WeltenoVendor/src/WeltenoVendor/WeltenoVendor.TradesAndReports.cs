/*
 * Serves trade history, order history and three report types by sending requests to the engine and
 * blocking until the matching reply arrives. Each request takes a new id from the shared requestId
 * counter. It stores a ResponseWaiter under that id in responcesCache, calls an oEngine replay
 * method with the id, waits with a timeout, and then removes the waiter. Callbacks match incoming
 * replies to waiters by their Context value and fill them in. Account lookups go through
 * rAccountsCache, and RMS data is read straight from rmsProductsCache with no request.
 */
namespace WeltenoVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;

    using com.prideren.rapi;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    public sealed partial class WeltenoVendor : Vendor
    {
        #region Base getters

        /// <summary>
        /// Collects trades for every cached account into one list. If the requested end lies more
        /// than 30 hours in the past, it returns an empty list without any request. For example, a
        /// To of two days ago gives a gap of 48 hours, so no engine call is made.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var res = new List<MessageTrade>();
            var timeGap = DateTime.UtcNow - parameters.To;
            if (timeGap.TotalHours > 30)
            {
                return res;
            }

            foreach (var account in this.rAccountsCache.Values)
            {
                // The waiter goes into the cache before the engine call, so a reply that arrives
                // at once can still find it by request id.
                var responce = new ResponseWaiter<ExecutionReplayInfo>(Interlocked.Increment(ref this.requestId));
                this.responcesCache[responce.RequestId] = responce;
                // Both time arguments are zero. The From/To window is applied locally to each
                // built trade further down.
                this.oEngine.replayExecutions(account, 0, 0, responce.RequestId);
                // On a 15 second timeout or cancellation, the method returns only the trades
                // gathered from earlier accounts and skips the rest.
                if (!responce.WaitForResponse(TimeSpan.FromSeconds(15), parameters.CancellationToken))
                {
                    this.responcesCache.TryRemove(responce.RequestId, out _);
                    return res;
                }

                this.responcesCache.TryRemove(responce.RequestId, out _);
                // A null reply also ends the whole loop early instead of moving on to the next
                // account.
                if (responce.Response == null)
                {
                    return res;
                }

                foreach (var order in responce.Response.Executions)
                {
                    // Entries with either of the two SOD report types are skipped and never become
                    // trade messages.
                    if (order.ReportType == Constants.REPORT_TYPE_SOD_MODIFY
                        || order.ReportType == Constants.REPORT_TYPE_SOD)
                        continue;
                    var trade = CreateTradeMessage(order);
                    // Both bounds are inclusive. A trade stamped exactly at From or To is kept.
                    if (trade.DateTime < parameters.From || trade.DateTime > parameters.To)
                        continue;
                    res.Add(trade);
                }
            }

            return res;
        }

        /// <summary>
        /// Builds order-history messages for all cached accounts and keeps those whose
        /// LastUpdateTime lies inside the inclusive From/To window. The per-day engine requests in
        /// the helper are deferred, so they actually run while ToArray enumerates the chain.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            return this.rAccountsCache.Values
                .SelectMany(a => this.GetOrdersHistory(a, parameters.From, parameters.To, parameters.CancellationToken))
                .Select(
                    lineInfo =>
                        {
                            // The symbol id is built from the symbol and exchange that the engine
                            // reports for the order line.
                            var ho = new MessageOrderHistory(GenerateSymbolId(lineInfo.Symbol, lineInfo.Exchange));
                            FillOpenOrderMessage(ho, lineInfo, null);
                            return ho;
                        })
                .Where(ho => ho.LastUpdateTime >= parameters.From)
                .Where(ho => ho.LastUpdateTime <= parameters.To)
                .ToArray();
        }

        /// <summary>
        /// Splits the window into calendar days. Each past day is asked for with
        /// replayHistoricalOrders, and the current UTC day is asked for once with replayAllOrders.
        /// For example, with From two days ago and To today, the range holds three dates. The two
        /// past days become two historical requests, and today becomes one replayAllOrders call.
        /// </summary>
        private IEnumerable<LineInfo> GetOrdersHistory(
            AccountInfo rAccount,
            DateTime from,
            DateTime to,
            CancellationToken cancellationToken)
        {
            // The count is whole days between the two dates plus one, so a same-day window gives
            // one date. To's date must not fall before From's date. Otherwise the count is
            // negative and Enumerable.Range throws.
            var dateRange = Enumerable
                .Range(0, (int)(to.Date - from.Date).TotalDays + 1)
                .Select(x => from.Date.AddDays(x));
            // Today is taken from the platform's UTC clock. It is compared against dates taken
            // from From.Date, so it must be the same kind of calendar date to match.
            var currentDate = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
            // This query is deferred. The historical requests are sent only when the result is
            // enumerated, and again each time it is enumerated.
            var orders = dateRange.Except(new[] { currentDate })
                .SelectMany(
                    curDate =>
                        {
                            var response = new ResponseWaiter<OrderReplayInfo>(Interlocked.Increment(ref this.requestId));
                            this.responcesCache[response.RequestId] = response;
                            // The day is passed as text in R_DATE_FORMAT, one request per date.
                            this.oEngine.replayHistoricalOrders(rAccount, curDate.ToString(R_DATE_FORMAT), response.RequestId);
                            // The wait result is ignored. A day that times out or is cancelled
                            // adds nothing if no reply was stored, because a null Response turns
                            // into an empty array.
                            response.WaitForResponse(TimeSpan.FromMinutes(3), cancellationToken);
                            this.responcesCache.TryRemove(response.RequestId, out _);
                            return response.Response?.Orders ?? Array.Empty<LineInfo>();
                        });

            // Unlike the past days, today's request is sent right away, during this call.
            if (dateRange.Contains(currentDate))
            {
                var response = new ResponseWaiter<OrderReplayInfo>(Interlocked.Increment(ref this.requestId));
                this.responcesCache[response.RequestId] = response;
                // The whole From/To window is sent as Unix seconds, not just today's date.
                this.oEngine.replayAllOrders(
                    rAccount,
                    (int)new DateTimeOffset(from).ToUnixTimeSeconds(),
                    (int)new DateTimeOffset(to).ToUnixTimeSeconds(),
                    response.RequestId);
                response.WaitForResponse(TimeSpan.FromMinutes(3), cancellationToken);
                this.responcesCache.TryRemove(response.RequestId, out _);
                var tradingDayOrders = response.Response?.Orders;
                if (tradingDayOrders is not null)
                {
                    // Union drops lines that LineInfo equality treats as duplicates, then appends
                    // today's lines after the historical ones.
                    orders = orders.Union(tradingDayOrders);
                }
            }

            return orders;
        }

        /// <summary>
        /// Describes the three report types to the platform. The setting names given here,
        /// "Account", "From" and "To", are the keys that the generators read back with GetValue.
        /// Renaming one on a single side breaks the report.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return
                [
                    new MessageReportType
                    {
                        Id = ReportTypeId.Trades,
                        Name = "Trades",
                        Parameters =
                            [
                                new SettingItemAccount("Account"),
                                new SettingItemDateTime("From"),
                                new SettingItemDateTime("To"),
                            ],
                    },
                    new MessageReportType
                    {
                        Id = ReportTypeId.OrdersHistory,
                        Name = "Orders history",
                        Parameters =
                            [
                                new SettingItemAccount("Account"),
                                new SettingItemDateTime("From"),
                                new SettingItemDateTime("To"),
                            ],
                    },
                    new MessageReportType
                    {
                        Id = ReportTypeId.ProductRmsInfo,
                        Name = "Product RMS info",
                        Parameters =
                            [
                                new SettingItemAccount("Account"),
                            ],
                    },
                ];
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            // Chooses the generator by report id. Any id not listed here falls through to the base
            // vendor's handling.
            var report = reportRequestParameters.ReportType.Id switch
            {
                ReportTypeId.Trades => this.GenerateTradesReport(reportRequestParameters),
                ReportTypeId.OrdersHistory => this.GenerateOrdersHistoryReport(reportRequestParameters),
                ReportTypeId.ProductRmsInfo => this.GenerateProductRmsInfoReport(reportRequestParameters),
                _ => base.GenerateReport(reportRequestParameters),
            };

            return report;
        }

        /// <summary>
        /// Builds the trades report for one chosen account over the From/To window. If the account
        /// is missing, unknown, times out or gets a null reply, the result is a report with no
        /// columns and no rows.
        /// </summary>
        private Report GenerateTradesReport(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            var account = reportRequestParameters.ReportType.Settings.GetValue<Account?>("Account");
            if (account is null)
            {
                return report;
            }

            // The platform account id is used to find the engine account object needed for the
            // request.
            if (!this.rAccountsCache.TryGetValue(account.Id, out var rAccount))
            {
                return report;
            }

            var responce = new ResponseWaiter<ExecutionReplayInfo>(Interlocked.Increment(ref this.requestId));
            this.responcesCache[responce.RequestId] = responce;
            var from = reportRequestParameters.ReportType.Settings.GetValue<DateTime>("From");
            var to = reportRequestParameters.ReportType.Settings.GetValue<DateTime>("To");
            from.SetKind(DateTimeKind.Utc);
            to.SetKind(DateTimeKind.Utc);
            // The window is sent to the engine as Unix seconds. The filtering therefore happens on
            // the engine side, unlike GetTrades.
            var fromStamp = (int)new DateTimeOffset(from).ToUnixTimeSeconds();
            var toStamp = (int)new DateTimeOffset(to).ToUnixTimeSeconds();
            this.oEngine.replayExecutions(rAccount, fromStamp, toStamp, responce.RequestId);
            // This report allows a three minute wait, while GetTrades allows fifteen seconds per
            // account.
            if (!responce.WaitForResponse(TimeSpan.FromMinutes(3), reportRequestParameters.CancellationToken))
            {
                this.responcesCache.TryRemove(responce.RequestId, out _);
                return report;
            }

            this.responcesCache.TryRemove(responce.RequestId, out _);
            if (responce.Response == null)
            {
                return report;
            }

            // The column order here must match the order of the AddCell calls in the loop below.
            // Cells are placed by position.
            report.AddColumn("Id", ComparingType.String);
            report.AddColumn("Symbol", ComparingType.String);
            report.AddColumn("Account", ComparingType.String);
            report.AddColumn("Order Id", ComparingType.String);
            report.AddColumn("Time.", ComparingType.DateTime);
            report.AddColumn("Side", ComparingType.String);
            report.AddColumn("Order type", ComparingType.String);
            report.AddColumn("Quantity", ComparingType.Double);
            report.AddColumn("Price", ComparingType.Double);
            report.AddColumn("UserMsg", ComparingType.String);
            report.AddColumn("LiquidityIndicator", ComparingType.String);
            report.AddColumn("PositionDisposition", ComparingType.String);
            foreach (var execution in responce.Response.Executions)
            {
                // Entries with either SOD report type are left out of the report, just as in
                // GetTrades.
                if (execution.ReportType == Constants.REPORT_TYPE_SOD_MODIFY
                    || execution.ReportType == Constants.REPORT_TYPE_SOD)
                    continue;
                var row = new ReportRow();
                row.AddCell(execution.ReportId);
                row.AddCell(execution.Symbol);
                row.AddCell(execution.Account.AccountId);
                row.AddCell(execution.OrderNum);
                // The time is whole seconds since the Unix epoch plus the microsecond part. For
                // example, Ssboe 1000 and Usecs 250000 give a time 1000.25 seconds after the
                // epoch, in UTC.
                row.AddCell(
                    DateTimeOffset.FromUnixTimeSeconds(execution.Ssboe).UtcDateTime.AddMicroseconds(execution.Usecs));
                row.AddCell(GetSide(execution.BuySellType));
                row.AddCell(GetOrderTypeId(execution.OrderType));
                row.AddCell(execution.FillSize);
                row.AddCell(execution.FillPrice);
                row.AddCell(execution.UserMsg);
                row.AddCell(execution.LiquidityIndicator);
                row.AddCell(execution.PositionDisposition);
                report.Rows.Add(row);
            }

            return report;
        }

        /// <summary>
        /// Builds the orders-history report for one account. The columns are added before the
        /// fetch, so an empty result still shows headers. If the account is missing or unknown, the
        /// report has neither columns nor rows.
        /// </summary>
        private Report GenerateOrdersHistoryReport(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            var account = reportRequestParameters.ReportType.Settings.GetValue<Account?>("Account");
            if (account is null)
            {
                return report;
            }

            if (!this.rAccountsCache.TryGetValue(account.Id, out var rAccount))
            {
                return report;
            }

            var from = reportRequestParameters.ReportType.Settings.GetValue<DateTime>("From");
            var to = reportRequestParameters.ReportType.Settings.GetValue<DateTime>("To");
            report.AddColumn("Symbol", ComparingType.String);
            report.AddColumn("Account", ComparingType.String);
            report.AddColumn("Order Id", ComparingType.String);
            report.AddColumn("Order type", ComparingType.String);
            report.AddColumn("Side", ComparingType.String);
            report.AddColumn("Tiff", ComparingType.String);
            report.AddColumn("Filled", ComparingType.Double);
            report.AddColumn("QuantityToFill", ComparingType.Double);
            report.AddColumn("Unfilled", ComparingType.Double);
            report.AddColumn("Status", ComparingType.String);
            report.AddColumn("CompletionReason", ComparingType.String);
            report.AddColumn("UserMsg", ComparingType.String);
            report.AddColumn("Time.", ComparingType.DateTime);
            report.AddColumn("Price", ComparingType.Double);
            report.AddColumn("TriggerPrice", ComparingType.Double);
            report.AddColumn("TrailOffset", ComparingType.Double);
            report.AddColumn("TriggerCmpOperator", ComparingType.Int);
            report.AddColumn("TriggerPriceId", ComparingType.Int);
            report.AddColumn("GroupId", ComparingType.String);
            // Rows are replaced with the filtered lines. The time of each line is rebuilt from
            // Ssboe and Usecs in the same way as the Time column, and both window bounds are
            // inclusive.
            report.Rows = this.GetOrdersHistory(rAccount, from, to, reportRequestParameters.CancellationToken)
                .Where(
                    lineInfo =>
                        DateTimeOffset.FromUnixTimeSeconds(lineInfo.Ssboe).UtcDateTime.AddMicroseconds(lineInfo.Usecs)
                        >= from)
                .Where(
                    lineInfo =>
                        DateTimeOffset.FromUnixTimeSeconds(lineInfo.Ssboe).UtcDateTime.AddMicroseconds(lineInfo.Usecs)
                        <= to)
                .Select(
                    lineInfo =>
                    {
                        // Each cell's position must line up with the column list above.
                        var row = new ReportRow();
                        row.AddCell(lineInfo.Symbol);
                        row.AddCell(lineInfo.Account.AccountId);
                        row.AddCell(lineInfo.OrderNum);
                        row.AddCell(GetOrderTypeId(lineInfo.OrderType));
                        row.AddCell(GetSide(lineInfo.BuySellType));
                        row.AddCell(GetTiff(lineInfo.OrderDuration));
                        row.AddCell(lineInfo.Filled);
                        row.AddCell(lineInfo.QuantityToFill);
                        row.AddCell(lineInfo.Unfilled);
                        row.AddCell(lineInfo.Status);
                        row.AddCell(lineInfo.CompletionReason);
                        row.AddCell(lineInfo.UserMsg);
                        row.AddCell(
                            DateTimeOffset.FromUnixTimeSeconds(lineInfo.Ssboe).UtcDateTime.AddMicroseconds(lineInfo.Usecs));
                        row.AddCell(lineInfo.PriceToFill);
                        row.AddCell(lineInfo.TriggerPrice);
                        row.AddCell(lineInfo.TrailByTicks);
                        row.AddCell(lineInfo.TriggerCmpOperator);
                        row.AddCell(lineInfo.TriggerPriceId);
                        // The GroupId column is filled from the line's linked order numbers.
                        row.AddCell(lineInfo.LinkedOrderNums);
                        return row;
                    })
                .ToList();
            return report;
        }

        /// <summary>
        /// Builds the RMS report straight from rmsProductsCache for the chosen account, with no
        /// engine request. It shows whatever the cache holds at that moment. If the account has no
        /// entry, the report is empty and has no columns.
        /// </summary>
        private Report GenerateProductRmsInfoReport(ReportRequestParameters reportRequestParameters)
        {
            var report = new Report();
            var account = reportRequestParameters.ReportType.Settings.GetValue<Account?>("Account");
            if (account is null)
            {
                return report;
            }

            if (!this.rmsProductsCache.TryGetValue(account.Id, out var rmsProducts))
            {
                return report;
            }

            report.AddColumn("Product code", ComparingType.String);
            report.AddColumn("Commission fill rate", ComparingType.Double);
            report.AddColumn("Loss limit", ComparingType.Double);
            report.AddColumn("Max order quantity", ComparingType.Double);
            report.AddColumn("Max order quantity flag", ComparingType.String);
            report.AddColumn("Buy limit", ComparingType.Double);
            report.AddColumn("Buy limit flag", ComparingType.String);
            report.AddColumn("Buy long margin rate", ComparingType.Double);
            report.AddColumn("Sell limit", ComparingType.Double);
            report.AddColumn("Sell limit flag", ComparingType.String);
            report.AddColumn("Sell short margin rate", ComparingType.Double);
            // There is one row per product in the account's cache entry. Rows follow the order of
            // the cache's values.
            foreach (var productRms in rmsProducts.Values)
            {
                var row = new ReportRow();
                row.AddCell(productRms.ProductCode);
                row.AddCell(productRms.CommissionFillRate);
                row.AddCell(productRms.LossLimit);
                // Quantity limits are cast to double because these columns are declared as Double.
                row.AddCell((double)productRms.MaxOrderQty);
                // Flags are shown as their ToString text in String columns.
                row.AddCell(productRms.MaxOrderQtyFlag.ToString());
                row.AddCell((double)productRms.BuyLimit);
                row.AddCell(productRms.BuyLimitFlag.ToString());
                row.AddCell(productRms.BuyLongMarginRate);
                row.AddCell((double)productRms.SellLimit);
                row.AddCell(productRms.SellLimitFlag.ToString());
                row.AddCell(productRms.SellShortMarginRate);
                report.Rows.Add(row);
            }

            return report;
        }
        #endregion

        #region Callbacks
        /// <summary>
        /// Alerts are not tied to a request. They are queued for later handling instead of
        /// completing a waiter.
        /// </summary>
        private void OCallbacks_AlertRecieved(AlertInfo obj)
        {
            this.alertInfoQueue.Enqueue(obj);
        }

        /// <summary>
        /// The reply's Context is the request id handed to the engine. The waiter is completed only
        /// if it is still cached and has the matching reply type. A late reply, after its waiter
        /// timed out and was removed, is dropped.
        /// </summary>
        private void OCallbacks_UserProfileRecieved(UserProfileInfo obj)
        {
            if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
                && waiter is ResponseWaiter<UserProfileInfo> userProfileResponseWaiter)
            {
                // Response is set before isFinish, so a thread that sees the finish flag also
                // finds the reply in place.
                userProfileResponseWaiter.Response = obj;
                userProfileResponseWaiter.isFinish = true;
            }
        }

        /// <summary>
        /// This follows the same matching rule as the user-profile reply: by context id and by
        /// waiter type.
        /// </summary>
        private void OCallbacks_ExchangeListRecieved(ExchangeListInfo obj)
        {
            if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
                && waiter is ResponseWaiter<ExchangeListInfo> exchangeListResponseWaiter)
            {
                // The reply is stored first, and then the finish flag is raised.
                exchangeListResponseWaiter.Response = obj;
                exchangeListResponseWaiter.isFinish = true;
            }
        }

        /// <summary>
        /// An instrument search reply completes only a waiter of its own type registered under the
        /// same id.
        /// </summary>
        private void OCallbacks_InstrumentSearchRecieved(InstrumentSearchInfo obj)
        {
            if (this.responcesCache.TryGetValue(obj.Context, out var waiter)
                && waiter is ResponseWaiter<InstrumentSearchInfo> instrumentSearchResponseWaiter)
            {
                // The reply is stored before the finish flag, as in the other callbacks.
                instrumentSearchResponseWaiter.Response = obj;
                instrumentSearchResponseWaiter.isFinish = true;
            }
        }
        #endregion
    }
}
