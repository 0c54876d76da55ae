/*
 * Converts the vendor's order-status and fill data into the platform's open-order and trade
 * messages, and holds the trades-history load settings. FillMessageOpenOrder fills one
 * MessageOpenOrder from an order status: it uses the time-in-force and status mapping helpers,
 * scales prices with the contract metadata, and finds the order's compound structure with
 * FindStrucutreForCurrentOrder. For OPO structures it shares bracketsCache with the rest of the
 * class. It reads the cached brackets when the order is the cached main order, and otherwise puts
 * a fresh cache entry under the order's chain id. GenerateTradeMessage turns each trade of the
 * order's transactions with status 11 into a MessageTrade, using
 * contractsMetadataCacheByContractId. GetSLTPHash reduces take-profit and stop-loss lists to one
 * order-sensitive number.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QUAREVIAVendor
{
    public sealed partial class QUAREVIAVendor : Vendor
    {
        #region Convertors
        /// <summary>
        /// The uint duration is cast to int and then to the vendor Duration enum, so each enum
        /// member maps one-to-one. FAK becomes IOC, and any value outside the listed cases falls
        /// back to TimeInForce.Default instead of throwing.
        /// </summary>
        private static TimeInForce GetTimeInForce(uint duration)
        {
            switch ((Order2.Order.Duration)(int)duration)
            {
                case Order2.Order.Duration.DurationDay:
                    {
                        return TimeInForce.Day;
                    }

                case Order2.Order.Duration.DurationGtc:
                    {
                        return TimeInForce.GTC;
                    }

                case Order2.Order.Duration.DurationGtd:
                    {
                        return TimeInForce.GTD;
                    }

                case Order2.Order.Duration.DurationGtt:
                    {
                        return TimeInForce.GTT;
                    }

                case Order2.Order.Duration.DurationFok:
                    {
                        return TimeInForce.FOK;
                    }

                case Order2.Order.Duration.DurationFak:
                    {
                        return TimeInForce.IOC;
                    }

                case Order2.Order.Duration.DurationAto:
                    {
                        return TimeInForce.ATO;
                    }

                case Order2.Order.Duration.DurationAtc:
                    {
                        return TimeInForce.ATC;
                    }

                default:
                    {
                        return TimeInForce.Default;
                    }
            }
        }

        /// <summary>
        /// Several vendor states collapse into one platform state. InTransit, InCancel, Suspended,
        /// Activeat, Working and InModify all report as Opened. Expired, Cancelled and Disconnected
        /// all report as Cancelled. Unlisted states give Unspecified, so callers must handle that
        /// value.
        /// </summary>
        private static OrderStatus GetOrderStatus(Shared1.OrderStatus.Status status)
        {
            switch (status)
            {
                case Shared1.OrderStatus.Status.InTransit:
                case Shared1.OrderStatus.Status.InCancel:
                case Shared1.OrderStatus.Status.Suspended:
                case Shared1.OrderStatus.Status.Activeat:
                    {
                        return OrderStatus.Opened;
                    }

                case Shared1.OrderStatus.Status.Rejected:
                    {
                        return OrderStatus.Refused;
                    }

                case Shared1.OrderStatus.Status.Working:
                    {
                        return OrderStatus.Opened;
                    }

                case Shared1.OrderStatus.Status.Expired:
                case Shared1.OrderStatus.Status.Cancelled:
                case Shared1.OrderStatus.Status.Disconnected:
                    {
                        return OrderStatus.Cancelled;
                    }

                case Shared1.OrderStatus.Status.Filled:
                    {
                        return OrderStatus.Filled;
                    }

                case Shared1.OrderStatus.Status.InModify:
                    {
                        return OrderStatus.Opened;
                    }

                default:
                    {
                        return OrderStatus.Unspecified;
                    }
            }
        }

        /// <summary>
        /// Converts QUAREVIA order status to MessageOpenOrder
        /// </summary>
        /// <param name="messageOpenOrder">Result messageOpenOrder</param>
        /// <param name="orderStatus">QUAREVIA order status</param>
        /// <param name="contractMetadata">QUAREVIA contract metadata</param>
        /// <param name="status">Our order status</param>
        /// <param name="originalStatus">Original order status</param>
        private void FillMessageOpenOrder(MessageOpenOrder messageOpenOrder, Order2.OrderStatus orderStatus, Metadata2.ContractMetadata contractMetadata, OrderStatus status, Shared1.OrderStatus.Status originalStatus)
        {
            // Extra info items are collected here and attached only at the end of the try block,
            // and only if there are any.
            List<AdditionalInfoItem> additionalInfoItems = new List<AdditionalInfoItem>();
            // The chain order id serves as the platform order id, and it is the same key that
            // bracketsCache and the structure lookup below use.
            messageOpenOrder.OrderId = orderStatus.ChainOrderId;
            messageOpenOrder.AccountId = orderStatus.AccountId.ToString();
            // Total quantity is rebuilt from remaining plus filled, e.g. remaining 3 and filled 2
            // give a total of 5.
            messageOpenOrder.TotalQuantity = QUAREVIATypeConvertors.ToDouble(orderStatus.RemainingQty) + QUAREVIATypeConvertors.ToDouble(orderStatus.FillQty);
            messageOpenOrder.FilledQuantity = QUAREVIATypeConvertors.ToDouble(orderStatus.FillQty);
            messageOpenOrder.Status = status;
            messageOpenOrder.OriginalStatus = originalStatus.ToString();
            messageOpenOrder.OrderTypeId = GetOrderType(orderStatus.Order.order_type);
            messageOpenOrder.TimeInForce = GetTimeInForce(orderStatus.Order.duration);
            // Only side value 1 means Buy; every other value, including 0, is treated as Sell.
            messageOpenOrder.Side = orderStatus.Order.side == 1 ? Side.Buy : Side.Sell;
            messageOpenOrder.LastUpdateTime = orderStatus.StatusUtcTimestamp ?? Core.Instance.TimeUtils.DateTimeUtcNow;
            // A zero scaled price means no limit price, so Price is left untouched. Otherwise the
            // price is scaled to a real value, e.g. 12345 * 0.01 = 123.45.
            if (orderStatus.Order.ScaledLimitPrice != 0)
            {
                messageOpenOrder.Price = orderStatus.Order.ScaledLimitPrice * contractMetadata.CorrectPriceScale;
            }

            if (orderStatus.Order.ScaledStopPrice != 0)
            {
                messageOpenOrder.TriggerPrice = orderStatus.Order.ScaledStopPrice * contractMetadata.CorrectPriceScale;
            }

            if (orderStatus.Order.ScaledTrailOffset != 0)
            {
                // The trail offset is turned into ticks: a scaled 50 * 0.01 = 0.5, and 0.5 / tick
                // size 0.25 = 2 ticks. The info item below truncates this value to an int.
                var trailOffset = orderStatus.Order.ScaledTrailOffset * contractMetadata.CorrectPriceScale / contractMetadata.TickSize;
                messageOpenOrder.TrailOffset = trailOffset;
                additionalInfoItems.Add(new AdditionalInfoItem
                {
                    Id = "TrailOffset",
                    NameKey = loc.key("TrailOffset"),
                    DataType = ComparingType.IntType,
                    Value = (int)trailOffset
                });
            }

            // Only GTD and GTT orders carry an expiry, computed as baseTime plus GoodThruDate
            // milliseconds.
            if (messageOpenOrder.TimeInForce == TimeInForce.GTD || messageOpenOrder.TimeInForce == TimeInForce.GTT)
            {
                messageOpenOrder.ExpirationTime = this.baseTime.AddMilliseconds(orderStatus.Order.GoodThruDate);
            }

            var attrComment = orderStatus.Order.UserAttributes.FirstOrDefault(attr => attr.Name == COMMENT_USER_ATTRIBUTE);
            if (attrComment != null && !string.IsNullOrEmpty(attrComment.Value))
            {
                // The comment attribute is stored with placeholder codes, so the commas and double
                // quotes are put back before display.
                messageOpenOrder.Comment = attrComment.Value.Replace(COMMA_REPLACE_CODE, ",").Replace(QUOTES_REPLACE_CODE, "\"");
            }

            // The average fill price is scaled the same way as the limit and stop prices, even
            // when it is zero.
            messageOpenOrder.AverageFillPrice = orderStatus.ScaledAvgFillPrice * contractMetadata.CorrectPriceScale;

            // Searches the whole nested compound structure for the sub-structure that lists this
            // order directly; null means the order is standalone.
            var structure = FindStrucutreForCurrentOrder(orderStatus.CompoundOrderStructure, messageOpenOrder.OrderId);
            if (structure != null)
            {
                switch ((Order2.CompoundOrder.Type)(int)structure.Type)
                {
                    case Order2.CompoundOrder.Type.TypeOpo: //SLTP
                        {
                            // Main order of the structure with cached brackets
                            if (structure.CompoundOrderEntries[0].ChainOrderId == orderStatus.ChainOrderId && this.bracketsCache.TryGetValue(orderStatus.ChainOrderId, out var cache))
                            {
                                // A structure with nonzero profit or loss offsets describes its
                                // brackets by those offsets. The items are then built from the
                                // structure rather than from cached bracket orders, each sized by
                                // the main order's remaining quantity.
                                if (structure.LossOffset != 0 || structure.ProfitOffset != 0)
                                {
                                    if (structure.ProfitOffset != 0)
                                    {
                                        messageOpenOrder.TakeProfitItems.Add(SlTpHolder.CreateTP(structure.ProfitOffset, PriceMeasurement.Offset, QUAREVIATypeConvertors.ToDouble(orderStatus.RemainingQty)));
                                    }

                                    if (structure.LossOffset != 0)
                                    {
                                        messageOpenOrder.StopLossItems.Add(SlTpHolder.CreateSL(structure.LossOffset, PriceMeasurement.Offset, false, QUAREVIATypeConvertors.ToDouble(orderStatus.RemainingQty)));
                                    }
                                }
                                else
                                {
                                    //BracketsOrders
                                    double mainLimitPrice;

                                    // The bracket offsets are measured from the main order's limit
                                    // price, or from its trigger price when Price holds NaN.
                                    if (!double.IsNaN(messageOpenOrder.Price))
                                    {
                                        mainLimitPrice = messageOpenOrder.Price;
                                    }
                                    else
                                    {
                                        mainLimitPrice = messageOpenOrder.TriggerPrice;
                                    }

                                    // Each cached bracket becomes an item; brackets whose type is
                                    // neither Limit nor Stop are skipped.
                                    foreach (var order in cache.Brackets.Values)
                                    {
                                        switch (GetOrderType(order.Order.order_type))
                                        {
                                            case "Limit":
                                                // The take-profit distance is in ticks and
                                                // sign-flipped for sells, so a favourable target is
                                                // positive. For a buy with main 100, TP limit 101
                                                // and tick 0.25, (101 - 100) / 0.25 = 4 ticks.
                                                messageOpenOrder.TakeProfitItems.Add(SlTpHolder.CreateTP(((messageOpenOrder.Side == Side.Buy) ? 1 : -1) * (order.Order.ScaledLimitPrice * contractMetadata.CorrectPriceScale - mainLimitPrice) / contractMetadata.TickSize, PriceMeasurement.Offset, QUAREVIATypeConvertors.ToDouble(order.RemainingQty)));
                                                break;
                                            case "Stop":
                                                // The stop-loss distance is measured the opposite
                                                // way from take-profit. For a buy with main 100,
                                                // stop 99.5 and tick 0.25, (100 - 99.5) / 0.25 = 2
                                                // ticks; for a sell the sign is flipped.
                                                messageOpenOrder.StopLossItems.Add(SlTpHolder.CreateSL(((messageOpenOrder.Side == Side.Buy) ? 1 : -1) * (mainLimitPrice - order.Order.ScaledStopPrice * contractMetadata.CorrectPriceScale) / contractMetadata.TickSize, PriceMeasurement.Offset, false, QUAREVIATypeConvertors.ToDouble(order.RemainingQty)));
                                                break;
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // Reached when the order is not the first entry or has no cache
                                // yet. Any entry under this chain id is replaced with an empty
                                // one.
                                cache = new BracketsCacheItem();
                                this.bracketsCache[orderStatus.ChainOrderId] = cache;
                            }

                            // In both paths the cache keeps the latest status of this order as its
                            // main order.
                            cache.MainOrder = orderStatus;
                            break;
                        }

                    case Order2.CompoundOrder.Type.TypeOco: //OCO
                        {
                            // OCO legs share the structure's client compound id as their group id,
                            // which links them for the platform.
                            messageOpenOrder.GroupId = structure.ClCompoundId;
                            break;
                        }
                }
            }

            // A failure while building the extra info is only logged. AdditionalInfoItems is then
            // left unassigned, including the trail offset item added above, while the fields
            // already set stay filled.
            try
            {
                uint execInstruction = 0;
                if (orderStatus.Order.ExecInstructions != null && orderStatus.Order.ExecInstructions.Any())
                {
                    // Only the first exec instruction is read and shown; any further ones are
                    // ignored.
                    execInstruction = orderStatus.Order.ExecInstructions.First();
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Algorithmic",
                        NameKey = loc.key("Algorithmic"),
                        DataType = ComparingType.IntType,
                        Value = new SelectItem(((Order2.Order.ExecInstruction)(int)execInstruction).ToString(), (int)execInstruction)
                    });
                }

                if (orderStatus.Order.trailing_peg != 0)
                {
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Trailing peg",
                        NameKey = loc.key("Trailing peg"),
                        DataType = ComparingType.IntType,
                        Value = new SelectItem(((Order2.Order.TrailingPeg)(int)orderStatus.Order.trailing_peg).ToString(), (int)orderStatus.Order.trailing_peg)
                    });
                }

                // execInstruction stays 0 when the order has no exec instructions, so this block
                // runs only when the first instruction equals 2.
                if (execInstruction == 2)
                {
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Visible qty",
                        NameKey = loc.key("Visible qty"),
                        DataType = ComparingType.DoubleType,
                        Value = QUAREVIATypeConvertors.ToDouble(orderStatus.Order.VisibleQty)
                    });
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Minimal visible qty",
                        NameKey = loc.key("Minimal visible qty"),
                        DataType = ComparingType.DoubleType,
                        Value = QUAREVIATypeConvertors.ToDouble(orderStatus.Order.MinVisibleQty)
                    });
                }

                // activation
                if (orderStatus.Order.ActivationUtcTimestamp != null)
                {
                    // Each timestamp is reported as a pair: an enable flag set to true, then the
                    // time itself.
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Activation time enable",
                        NameKey = loc.key("Activation time enable"),
                        DataType = ComparingType.IntType,
                        Value = true
                    });
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Activation time",
                        NameKey = loc.key("Activation time"),
                        DataType = ComparingType.DateTimeType,
                        Value = orderStatus.Order.ActivationUtcTimestamp.GetValueOrDefault()
                    });
                }

                // suspension
                if (orderStatus.Order.SuspensionUtcTimestamp != null)
                {
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Suspension time enable",
                        NameKey = loc.key("Suspension time enable"),
                        DataType = ComparingType.IntType,
                        Value = true
                    });
                    additionalInfoItems.Add(new AdditionalInfoItem
                    {
                        Id = "Suspension time",
                        NameKey = loc.key("Suspension time"),
                        DataType = ComparingType.DateTimeType,
                        Value = orderStatus.Order.SuspensionUtcTimestamp.GetValueOrDefault()
                    });
                }

                // An empty list is not assigned, so AdditionalInfoItems keeps whatever value it
                // already had.
                if (additionalInfoItems.Any())
                {
                    messageOpenOrder.AdditionalInfoItems = additionalInfoItems;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        private static string CreatePositionId(Metadata2.ContractMetadata contractMetadata, string accountId)
        {
            // The position id joins the contract symbol and the account id with an underscore,
            // e.g. "ABC" and "42" give "ABC_42".
            return contractMetadata.ContractSymbol + "_" + accountId;
        }

        private IEnumerable<MessageTrade> GenerateTradeMessage(Order2.OrderStatus orderStatus)
        {
            var result = new List<MessageTrade>();
            var order = orderStatus.Order;

            // Without cached metadata there is no symbol or price scale, so no trades are produced
            // and an empty list is returned.
            if (!this.contractsMetadataCacheByContractId.TryGetValue(order.ContractId, out var contractMetadata))
            {
                return result;
            }

            foreach (var transactionStatus in orderStatus.TransactionStatuses)
            {
                // Only transactions whose status equals 11 produce trades; all others are skipped.
                if (transactionStatus.Status != 11)
                {
                    continue;
                }

                foreach (var trade in transactionStatus.Trades)
                {
                    // Position impact is not derived here; every trade is reported as Unknown.
                    var positionImpactType = PositionImpactType.Unknown;

                    var messageTrade = new MessageTrade
                    {
                        TradeId = trade.TradeId,
                        SymbolId = contractMetadata.ContractSymbol,
                        AccountId = orderStatus.AccountId.ToString(),
                        OrderId = orderStatus.ChainOrderId,
                        DateTime = trade.TradeUtcTimestamp.HasValue ? trade.TradeUtcTimestamp.Value : Core.Instance.TimeUtils.DateTimeUtcNow,
                        Side = orderStatus.Order.side == 1 ? Side.Buy : Side.Sell,
                        OrderTypeId = GetOrderType(order.order_type),
                        Quantity = QUAREVIATypeConvertors.ToDouble(trade.Qty),
                        Price = trade.ScaledPrice * contractMetadata.CorrectPriceScale,
                        PositionImpactType = positionImpactType
                    };

                    // The commission on the transaction is preferred over the one on the order.
                    // The chosen fee is attached to every trade in that transaction.
                    var fee = transactionStatus.FillCommission ?? orderStatus.FillCommission;
                    if (fee != null)
                    {
                        messageTrade.Fee = new PnLItem
                        {
                            AssetID = fee.CommissionCurrency,
                            Value = fee.commission
                        };
                    }

                    // The comment is decoded the same way as in FillMessageOpenOrder, so trades
                    // and orders show the same text.
                    var attrComment = orderStatus.Order.UserAttributes.FirstOrDefault(attr => attr.Name == COMMENT_USER_ATTRIBUTE);
                    if (attrComment != null && !string.IsNullOrEmpty(attrComment.Value))
                    {
                        messageTrade.Comment = attrComment.Value.Replace(COMMA_REPLACE_CODE, ",").Replace(QUOTES_REPLACE_CODE, "\"");
                    }

                    result.Add(messageTrade);
                }
            }

            return result;
        }

        /// <summary>
        /// Generates hash code for SLTPholders lists
        /// </summary>
        /// <param name="takeProfit">The take profit items.</param>
        /// <param name="stopLoss">The stop loss items.</param>
        /// <returns>Hashed list (int)</returns>
        private static int GetSLTPHash(IEnumerable<SlTpHolder> takeProfit, IEnumerable<SlTpHolder> stopLoss)
        {
            // The result depends on item order, and the different multipliers keep a take-profit
            // item from hashing like the same stop-loss item. Two empty lists give 17.
            var hash = 17;

            foreach (var tp in takeProfit)
            {
                // Each item mixes its price and quantity with XOR, so swapping the two values
                // within one item gives the same contribution.
                hash = (hash * 23) + (tp.Price.GetHashCode() ^ tp.Quantity.GetHashCode());
            }

            foreach (var sl in stopLoss)
            {
                hash = (hash * 29) + (sl.Price.GetHashCode() ^ sl.Quantity.GetHashCode());
            }

            return hash;
        }

        /// <summary>
        /// Returns null for a null structure. It first checks this level's entries, then searches
        /// each child depth-first, so the nearest structure that lists the order directly is
        /// returned.
        /// </summary>
        private static Order2.CompoundOrderStructure FindStrucutreForCurrentOrder(Order2.CompoundOrderStructure inputStruct, string orderId)
        {
            if (inputStruct == null)
            {
                return null;
            }

            foreach (var entry in inputStruct.CompoundOrderEntries)
            {
                if (entry.ChainOrderId == orderId)
                {
                    return inputStruct;
                }
            }

            foreach (var entry in inputStruct.CompoundOrderEntries)
            {
                // The recursion stops at the first child that contains the order; later siblings
                // are not searched.
                var structure = FindStrucutreForCurrentOrder(entry.CompoundOrderStructure, orderId);
                if (structure != null)
                {
                    return structure;
                }
            }

            return null;
        }
        #endregion

        #region User settings
        /// <summary>
        /// This method provides new trades load settings
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata() => new ()
        {
            AllowLocalStorage = true,
            LoadTradesFromCurrentTradingDate = true
        };
        #endregion
    }
}
