/*
 * Turns the broker API's order line reports and fill reports into platform messages for this
 * Vendor. ProcessLineInfo builds a MessageOpenOrder through FillOpenOrderMessage, then uses the
 * mapped status to push it as open, show a refusal ticket, or close the order, and it pushes an
 * order history entry after every report. Caches of time in force and OCO group ids, keyed by
 * order number, fill the gaps when a later report for the same order leaves those fields out.
 * GetBracketTiers makes a blocking request and waits for its reply through responcesCache, and
 * TryToSendTradeWithPnl pairs queued closing trades with queued PnL values under a lock.
 */
using System.Collections.ObjectModel;
using WeltenoVendor.Dto;
using TradingEmulator;
using System.Collections.Concurrent;
using System.Diagnostics;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using WeltenoVendor.SettingsManagement;
using WeltenoVendor.UserSettings;
using com.prideren.rapi;
using WeltenoVendor.Extensions;
using UsersAudit;
using loc = TradingPlatform.BusinessLayer.loc;
using WeltenoVendor.Repository;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor : Vendor
    {
        /// <summary>
        /// Maps the duration string to a TimeInForce by exact comparison with four constants; any
        /// other value, including null, gives default, which FillOpenOrderMessage reads as "not
        /// reported" and replaces with the cached value.
        /// </summary>
        private static TimeInForce GetTiff(string duration)
        {
            if (duration == Constants.ORDER_DURATION_DAY) 
                return TimeInForce.Day;
            if (duration == Constants.ORDER_DURATION_FOK) 
                return TimeInForce.FOK;
            if (duration == Constants.ORDER_DURATION_GTC) 
                return TimeInForce.GTC;
            if (duration == Constants.ORDER_DURATION_IOC) 
                return TimeInForce.IOC;
            
            return default;
        }

        /// <summary>
        /// Copies one line report into the open-order message. Optional values are set only when
        /// they are non-default or not NaN, so absent fields stay unset. It also reads and writes
        /// orderStatusTiffCache and ocoGroupIdCache, so a report that carries the duration or
        /// linked orders has to be processed before later reports that omit them.
        /// </summary>
        private void FillOpenOrderMessage(MessageOpenOrder oom, LineInfo lineInfo, BracketInfo bracketInfo)
        {
            oom.AccountId = lineInfo.Account.AccountId;
            oom.OrderId = lineInfo.OrderNum;
            // The second argument is true when a trail-by price id is present, so GetOrderTypeId
            // can tell a trailing order from a plain one.
            oom.OrderTypeId = GetOrderTypeId(lineInfo.OrderType, lineInfo.TrailByPriceId != default);
            oom.Side = GetSide(lineInfo.BuySellType);
            oom.TimeInForce = GetTiff(lineInfo.OrderDuration);
            oom.FilledQuantity = lineInfo.Filled;
            oom.TotalQuantity = lineInfo.GetTotalQuantity();
            oom.Status = GetOrderStatus(lineInfo.Status, lineInfo.CompletionReason);
            oom.OriginalStatus = lineInfo.Status;
            oom.Comment = lineInfo.UserMsg;
            oom.Remarks = lineInfo.Remarks;
            // Ssboe holds whole seconds and Usecs the microseconds within them; Ssboe 100 with
            // Usecs 250 gives 100 s plus 250 µs after the Unix epoch, in UTC.
            oom.LastUpdateTime = DateTimeOffset.FromUnixTimeSeconds(lineInfo.Ssboe).UtcDateTime.AddMicroseconds(lineInfo.Usecs);
            // A stop market order gets no Price even if PriceToFill is set, so only its trigger
            // price is shown.
            if (!lineInfo.PriceToFill.IsNanOrDefault() && lineInfo.OrderType != Constants.ORDER_TYPE_STOP_MARKET)
            {
                oom.Price = (double)lineInfo.PriceToFill;
            }
            if (!lineInfo.TriggerPrice.IsNanOrDefault())
            {
                oom.TriggerPrice = (double)lineInfo.TriggerPrice;
            }
            if (lineInfo.TrailByTicks != default)
            {
                oom.TrailOffset = lineInfo.TrailByTicks;
            }
            // This assignment replaces the info list, which is why it runs before the later blocks
            // that append to it with ??=.
            if (oom.OrderTypeId is "MarketIfTouched" or "LimitIfTouched")
            {
                oom.AdditionalInfoItems =
                [
                    new AdditionalInfoItem
                    {
                        Id = "TriggerCmpOperator",
                        NameKey = loc.key("Compare operator"),
                        DataType = ComparingType.String,
                        Value = lineInfo.TriggerCmpOperator
                    },
                    new AdditionalInfoItem
                    {
                        Id = "TriggerPriceId",
                        NameKey = loc.key("Compare price type"),
                        DataType = ComparingType.String,
                        Value = lineInfo.TriggerPriceId
                    }
                ];
            }

            // A known time in force is stored for the order. A default one means the report had no
            // duration, so the last stored value is reused. RemoveORder deletes the entry when the
            // order closes.
            if (oom.TimeInForce != default)
            {
                this.orderStatusTiffCache[oom.OrderId] = oom.TimeInForce;
            }
            else 
            {
                if (this.orderStatusTiffCache.TryGetValue(oom.OrderId, out var tiff))
                {
                    oom.TimeInForce = tiff;
                }
            }

            // If there are no linked order numbers, the cached group id is reused. If there are,
            // they overwrite the cache and become the GroupId.
            if (string.IsNullOrEmpty(lineInfo.LinkedOrderNums))
            {
                if (this.ocoGroupIdCache.TryGetValue(oom.OrderId, out var ocoId))
                {
                    oom.GroupId = ocoId;
                }
            }
            else
            {
                this.ocoGroupIdCache[oom.OrderId] = lineInfo.LinkedOrderNums;
                oom.GroupId = lineInfo.LinkedOrderNums;
            }
            
            // An average fill price of zero is taken to mean no fills yet, so the field is left
            // unset.
            if (lineInfo.AvgFillPrice != default)
            {
                oom.AverageFillPrice = lineInfo.AvgFillPrice;
            }

            // Bracket tiers with zero quantity are skipped. Each remaining tier becomes an
            // offset-based take profit or stop loss whose price is its tick count, and the
            // bracket's TrailingStop flag applies to every stop.
            if (bracketInfo != null)
            {
                foreach (var target in bracketInfo.Targets.Where(x => x.Qty != default).ToArray())
                {
                    oom.TakeProfitItems.Add(SlTpHolder.CreateTP(target.Ticks, PriceMeasurement.Offset, target.Qty));
                }

                foreach (var stop in bracketInfo.Stops.Where(x => x.Qty != default).ToArray())
                {
                    oom.StopLossItems.Add(SlTpHolder.CreateSL(stop.Ticks, PriceMeasurement.Offset, bracketInfo.TrailingStop, stop.Qty));
                }
            }

            // ??= creates the list only if the if-touched branch above has not already done so, so
            // the items from every branch add up in one list.
            if (!string.IsNullOrEmpty(lineInfo.OriginalOrderNum))
            {
                oom.AdditionalInfoItems ??= [];
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "Parent Order ID",
                    NameKey = loc.key("Parent Order ID"),
                    DataType = ComparingType.None,
                    Value = lineInfo.OriginalOrderNum
                });
            }
            if (!string.IsNullOrEmpty(lineInfo.ExchOrdId))
            {
                oom.AdditionalInfoItems ??= [];
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "ExchOrdId",
                    NameKey = loc.key("Exchange Order id"),
                    DataType = ComparingType.None,
                    Value = lineInfo.ExchOrdId
                });
            }
            // Only the exact lower-case value "yes" adds the flag; any other text is ignored.
            if (!string.IsNullOrEmpty(lineInfo.ToMarketOnReject) && lineInfo.ToMarketOnReject == "yes")
            {
                oom.AdditionalInfoItems ??= [];
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "ToMarketOnReject",
                    NameKey = loc.key("To market on reject"),
                    DataType = ComparingType.None,
                    Value = true
                });
            }
            // A non-zero CancelAfter adds two items: a flag and the number of seconds.
            if (lineInfo.CancelAfter != default)
            {
                oom.AdditionalInfoItems ??= [];
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "CancelAfterFlag",
                    NameKey = loc.key("Cancel after"),
                    DataType = ComparingType.None,
                    Value = true
                });
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "CancelAfter",
                    NameKey = loc.key("Cancel after seconds"),
                    DataType = ComparingType.String,
                    Value = lineInfo.CancelAfter
                });
            }
            // Either part being non-zero is enough. The cancel time is built from seconds plus
            // microseconds in the same way as LastUpdateTime.
            if (lineInfo.CancelSsboe != default || lineInfo.CancelUsecs != default)
            {
                oom.AdditionalInfoItems ??= [];
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "Cancel at",
                    NameKey = loc.key("Cancel at"),
                    DataType = ComparingType.None,
                    Value = true
                });
                oom.AdditionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "Cancel at time",
                    NameKey = loc.key("Cancel at time"),
                    DataType = ComparingType.CustomDateTime,
                    Value = DateTimeOffset.FromUnixTimeSeconds(lineInfo.CancelSsboe).UtcDateTime.AddMicroseconds(lineInfo.CancelUsecs)
                });
            }
        }

        /// <summary>
        /// First completes any string waiter whose key equals the report's Context by giving it the
        /// order number, so a caller blocked on placing an order learns its id. Then it builds the
        /// message and chooses by mapped status whether to keep or close the order.
        /// </summary>
        private void ProcessLineInfo(LineInfo obj, BracketInfo bracketInfo)
        {
            if (obj.Context != null && this.responcesCache.TryGetValue(obj.Context, out var waiter))
            {
                if (waiter is ResponseWaiter<string> stringWaiter)
                {
                    stringWaiter.Response = obj.OrderNum;
                    stringWaiter.isFinish = true;
                }
            }

            var oom = new MessageOpenOrder(GenerateSymbolId(obj.Symbol, obj.Exchange));
            this.FillOpenOrderMessage(oom, obj, bracketInfo);

            switch (oom.Status)
            {
                case OrderStatus.Opened:
                case OrderStatus.PartialFilled:
                case OrderStatus.Inactive:
                    // A modify-received report maps to Opened but is not pushed as an open-order
                    // update; it still reaches the history message at the end.
                    if (obj.Status != Constants.LINE_STATUS_MODIFY_RECEIVED)
                    {
                        this.PushMessage(oom);
                    }
                    // Non-empty remarks appear as a refusal ticket unless they start with "Orders"
                    // and end with "are linked."; "Orders 1, 2 are linked." is suppressed, while
                    // any other text is shown.
                    if (!string.IsNullOrEmpty(obj.Remarks) && (!obj.Remarks.StartsWith("Orders") || !obj.Remarks.EndsWith("are linked.")))
                    {
                        this.PushMessage(MessageDealTicket.CreateRefuseDealTicket(obj.Remarks));
                    }
                    break;
                case OrderStatus.Refused:
                    // A failed modify, cancel or link leaves the original order working, so only
                    // other failures close it.
                    if (obj.Status != Constants.LINE_STATUS_MODIFY_FAILED && obj.Status != Constants.LINE_STATUS_CANCEL_FAILED && obj.Status != LINK_ORDERS_FAILED)
                    {
                        this.RemoveORder(obj);
                    }
                    break;
                // Cancelled, Filled, None and any other status fall through to here and close the
                // order.
                case OrderStatus.None:
                default:
                    this.RemoveORder(obj);
                    break;
            }

            // The history entry is pushed for every report, whichever branch ran above.
            var oh = new MessageOrderHistory(oom);
            this.PushMessage(oh);
        }
        /// <summary>
        /// Closes the order on the platform and drops its cached time in force; the OCO group and
        /// bracket caches keep their entries.
        /// </summary>
        private void RemoveORder(LineInfo obj)
        {
            this.PushMessage(new MessageCloseOrder() { OrderId = obj.OrderNum });
            this.orderStatusTiffCache.TryRemove(obj.OrderNum, out _);
        }

        /// <summary>
        /// Blocks the caller for up to 15 seconds while the API replays every bracket for the
        /// account. It returns null on timeout, on a null reply or when no bracket matches orderId,
        /// and it caches only a bracket that was found.
        /// </summary>
        private BracketInfo GetBracketTiers(string orderId, AccountInfo accountInfo)
        {
            var waiter = new ResponseWaiter<Collection<BracketInfo>>(Interlocked.Increment(ref this.requestId));
            // The waiter is registered before the request is sent, so a fast reply can find it by
            // RequestId.
            this.responcesCache[waiter.RequestId] = waiter;
            this.oEngine.replayBrackets(accountInfo, waiter.RequestId);
            var success = waiter.WaitForResponse(TimeSpan.FromSeconds(15));
            // The waiter is removed whether or not a reply came, so a late reply finds nothing to
            // complete.
            this.responcesCache.TryRemove(waiter.RequestId, out _);
            if (!success)
            {
                return default;
            }

            if (waiter.Response == null)
            {
                return null;
            }

            // The replay covers the whole account, so the bracket for this order is picked by
            // order number.
            var bi = waiter.Response.FirstOrDefault(x => x.OrderNum == orderId);
            if (bi != null)
            {
                this.bracketInfoCache[orderId] = bi;
            }
            return bi;
        }

        /// <summary>
        /// Pairs closing trades with PnL values for one position in first-in, first-out order, and
        /// stops as soon as either queue is empty; leftovers wait for a later call. The queues are
        /// plain Queue instances, and the lock serialises all access made through this method.
        /// </summary>
        private void TryToSendTradeWithPnl(string positionID)
        {
            lock (this.tradePnlSync)
            {
                if (this.closingTradesPerSymbolCache.TryGetValue(positionID, out var closingTradesQueue) &&
                    this.pnlForClosingTradesPerSymbolCache.TryGetValue(positionID, out var pnlForClosingTradesQueue))
                {
                    while (closingTradesQueue.Count > 0 && pnlForClosingTradesQueue.Count > 0)
                    {
                        var closingTrade = closingTradesQueue.Dequeue();
                        var pnlForClosingTrade = pnlForClosingTradesQueue.Dequeue();
                        closingTrade.GrossPnl = pnlForClosingTrade;
                        // Net PnL is set only when fee and gross PnL are in the same asset; gross
                        // 50 minus fee 2.5 gives 47.5, and a fee in another asset leaves NetPnl
                        // unset.
                        if (closingTrade.GrossPnl.AssetID == closingTrade.Fee.AssetID)
                        {
                            closingTrade.NetPnl = new PnLItem { AssetID = pnlForClosingTrade.AssetID, Value = pnlForClosingTrade.Value - closingTrade.Fee.Value };
                        }
                        this.PushMessage(closingTrade);
                    }
                }
            }
        }

        /// <summary>
        /// Calls to this method are removed at compile time unless the garmerix_licences symbol is
        /// defined. Errors are logged rather than thrown, so auditing cannot break trade
        /// processing.
        /// </summary>
        [Conditional("garmerix_licences")]
        public void ReportPnlUserAuditGarmerix(MessageTrade tradeMsg)
        {
            try
            {
                // With no signed-in user there is nothing to report, so the method returns without
                // auditing.
                if (Core.Instance.Licences.CurrentUser == null)
                {
                    return;
                }
                this.userAudit.SendTradeInfo(Core.Instance.Licences.CurrentUser.Email, this.cachedIsLive, tradeMsg.Quantity);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// The trade id joins the order number with the cumulative filled quantity, so each partial
        /// fill gets its own id; order A1 filling 2 and then 3 gives "A1@2" and "A1@5". PositionId
        /// depends only on symbol and account, so all fills for that pair share it.
        /// </summary>
        private static MessageTrade CreateTradeMessage(OrderFillReport executions)
        {
            var symbol = GenerateSymbolId(executions.Symbol, executions.Exchange);
            return new MessageTrade
            {
                TradeId = $"{executions.OrderNum}@{executions.TotalFilled}",
                SymbolId = symbol,
                AccountId = executions.Account.AccountId,
                OrderId = executions.OrderNum,
                DateTime = DateTimeOffset.FromUnixTimeSeconds(executions.Ssboe).UtcDateTime.AddMicroseconds(executions.Usecs),
                Side = GetSide(executions.BuySellType),
                OrderTypeId = GetOrderTypeId(executions.OrderType),
                Quantity = executions.FillSize,
                Price = executions.FillPrice,
                PositionId = GeneratePositionId(symbol, executions.Account.AccountId),
                Comment = executions.UserMsg,
                PositionImpactType = executions.PositionDisposition switch
                {
                    "opening" => PositionImpactType.Open,
                    "closing" => PositionImpactType.Close,
                    _ => PositionImpactType.None,
                },
            };
        }

        /// <summary>
        /// True only for an offset-measured holder whose price, truncated to an integer, equals the
        /// tier's ticks and whose quantity equals the tier's quantity; a price of 4.9 truncates to
        /// 4 and matches Ticks 4.
        /// </summary>
        private static bool IsEquelSLTPAndBracketTier(SlTpHolder slTpHolder, BracketTier bracketTier) => slTpHolder.PriceMeasurement == PriceMeasurement.Offset &&
            (int)slTpHolder.Price == bracketTier.Ticks &&
            slTpHolder.Quantity == bracketTier.Qty;

        /// <summary>
        /// The reverse of the platform order type mapping. "Tr.stop" also maps to the stop market
        /// constant, and any unknown id gives null.
        /// </summary>
        private static string GetROrderTypeId(string orderType)
        {
            return orderType switch
            {
                "Market" => Constants.ORDER_TYPE_MARKET,
                "Limit" => Constants.ORDER_TYPE_LIMIT,
                "Stop" => Constants.ORDER_TYPE_STOP_MARKET,
                "StopLimit" => Constants.ORDER_TYPE_STOP_LIMIT,
                "MarketIfTouched" => Constants.ORDER_TYPE_MKT_IF_TOUCHED,
                "LimitIfTouched" => Constants.ORDER_TYPE_LMT_IF_TOUCHED,
                "Tr.stop" => Constants.ORDER_TYPE_STOP_MARKET,
                _ => null
            };
        }

        /// <summary>
        /// Pending, sent, received and modified states map to Opened, and partial maps to
        /// PartialFilled. Cancel-pending and cancel-received stay Opened, while the two gateway
        /// cancel states map to Cancelled. Failed modify, cancel or link maps to Refused, and any
        /// unmatched status gives None, which ProcessLineInfo closes.
        /// </summary>
        private static OrderStatus GetOrderStatus(string status, string completionReason)
        {
            if (status == Constants.LINE_STATUS_OPEN_PENDING)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_OPEN)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_MOD_TRIGGER_PENDING)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_TRIGGER_PENDING)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_PARTIAL)
            {
                return OrderStatus.PartialFilled;
            }
            if (status == Constants.LINE_STATUS_CANCEL_PENDING)
            {
                return OrderStatus.Opened;
            }
            // A complete order is split by reason: cancel gives Cancelled, failure or reject gives
            // Refused, fill or PFBC gives Filled, and unknown or any other reason gives None.
            if (status == Constants.LINE_STATUS_COMPLETE)
            {
                if (completionReason == Constants.COMPLETION_REASON_CANCEL)
                {
                    return OrderStatus.Cancelled;
                }

                if (completionReason == Constants.COMPLETION_REASON_FAILURE)
                {
                    return OrderStatus.Refused;
                }

                if (completionReason == Constants.COMPLETION_REASON_FILL)
                {
                    return OrderStatus.Filled;
                }
                
                if (completionReason ==Constants.COMPLETION_REASON_PFBC)
                {
                    return OrderStatus.Filled;
                }

                if (completionReason == Constants.COMPLETION_REASON_REJECT)
                {
                    return OrderStatus.Refused;
                }

                if (completionReason == Constants.COMPLETION_REASON_UNKNOWN)
                {
                    return OrderStatus.None;
                }

                return OrderStatus.None;
            }
            if (status == Constants.LINE_STATUS_MODIFY_PENDING)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_ORDER_SENT_TO_EXCH)
            {
                return OrderStatus.Opened;
            }
            // Because this maps to Cancelled, ProcessLineInfo closes the order as soon as the
            // cancel reaches the exchange, before the complete report arrives.
            if (status == Constants.LINE_STATUS_CANCEL_SENT_TO_EXCH)
            {
                return OrderStatus.Cancelled;
            }
            if (status == Constants.LINE_STATUS_MODIFY_SENT_TO_EXCH)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_ORDER_RCVD_BY_EXCH_GWAY)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_CANCEL_RCVD_BY_EXCH_GWAY)
            {
                return OrderStatus.Cancelled;
            }
            if (status == Constants.LINE_STATUS_MODIFY_RCVD_BY_EXCH_GWAY)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_ORDER_RECEIVED)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_MODIFY_RECEIVED)
            {
                return OrderStatus.Opened;
            }
            if (status == Constants.LINE_STATUS_CANCEL_RECEIVED)
            {
                return OrderStatus.Opened;
            }
            // These three Refused statuses are the ones ProcessLineInfo excludes from closing, so
            // the order stays open.
            if (status == Constants.LINE_STATUS_MODIFY_FAILED)
            {
                return OrderStatus.Refused;
            }
            if (status == Constants.LINE_STATUS_CANCEL_FAILED)
            {
                return OrderStatus.Refused;
            }
            if (status == Constants.LINE_STATUS_MODIFIED)
            {
                return OrderStatus.Opened;
            }
            if (status == LINK_ORDERS_FAILED)
            {
                return OrderStatus.Refused;
            }
            return OrderStatus.None;
        }

        /// <summary>
        /// Reports trade history metadata that allows trades to be stored locally.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new TradesHistoryMetadata {AllowLocalStorage = true};
        }
    }
}
