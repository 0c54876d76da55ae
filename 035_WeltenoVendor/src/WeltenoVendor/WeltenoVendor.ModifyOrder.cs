/*
 * Modifies a working order in one of two ways. If its stop-loss or take-profit setup differs from
 * the cached bracket info, the order is cancelled and placed again through PlaceOrder. Otherwise a
 * modify request is built and sent to the order engine, and the call blocks until a reply arrives
 * through a ResponseWaiter kept in responcesCache under a fresh request id. The waiter is put in
 * the cache before the request is sent so the reply can find it, and it is removed once the wait
 * ends.
 */
using com.prideren.rapi;
using WeltenoVendor.Extensions;
using System;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var sym = parameters.Symbol.Id;

            if (!this.rSymbolsCache.TryGetValue(sym, out RefDataInfo rSymbol))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown symbol");

            if (!this.rAccountsCache.TryGetValue(parameters.Account.Id, out AccountInfo rAccount))
                return TradingOperationResult.CreateError(parameters.RequestId, "Unknown account");

            // A missing entry leaves existedBracketInfo null, which here means the order has no
            // known bracket.
            this.bracketInfoCache.TryGetValue(parameters.OrderId, out BracketInfo existedBracketInfo);

            // Cancel-and-replace is needed when brackets are added to an order without them, or
            // when all brackets are removed from an order that has them.
            bool needModifyWithCloseAndPlacement = (existedBracketInfo == null
                && (parameters.TakeProfitItems.Any() || parameters.StopLossItems.Any()))
                || (existedBracketInfo != null
                    && !parameters.TakeProfitItems.Any()
                    && !parameters.StopLossItems.Any());

            if (existedBracketInfo != null)
            {
                // With brackets on both sides, a different number of targets forces a rebuild, and
                // so does any target that IsEquelSLTPAndBracketTier finds unequal at the same
                // index. The count check comes first and short-circuits, so the index loop runs
                // only when both lists have the same length.
                if (!needModifyWithCloseAndPlacement)
                    needModifyWithCloseAndPlacement =
                        existedBracketInfo.Targets.Count != parameters.TakeProfitItems.Count
                        || Enumerable.Range(0, existedBracketInfo.Targets.Count).Any(i => !IsEquelSLTPAndBracketTier(parameters.TakeProfitItems[i], existedBracketInfo.Targets[i]));

                // Stops are compared the same way, and only if the targets did not already force a
                // rebuild.
                if (!needModifyWithCloseAndPlacement)
                    needModifyWithCloseAndPlacement =
                        existedBracketInfo.Stops.Count != parameters.StopLossItems.Count
                        || Enumerable.Range(0, existedBracketInfo.Stops.Count).Any(i => !IsEquelSLTPAndBracketTier(parameters.StopLossItems[i], existedBracketInfo.Stops[i]));
            }

            if (needModifyWithCloseAndPlacement)
            {
                lock (this.tradingOperationLocker)
                    this.oEngine.cancelOrder(rAccount,
                        parameters.OrderId,
                        Constants.ORDER_ENTRY_TYPE_AUTO,
                        null,
                        string.Empty,
                        null,
                        parameters.RequestId);

                // The new placement starts right after the cancel is sent, and its result is
                // returned directly, so this path never waits for a modify reply.
                return PlaceOrder(new PlaceOrderRequestParameters(parameters));
            }

            // Interlocked.Increment gives each waiting request a unique id across threads. The
            // same id is sent as Context so the reply can be matched to this waiter.
            ResponseWaiter<string> response = new(Interlocked.Increment(ref this.requestId));
            this.responcesCache[response.RequestId] = response;

            var nParams = new ModifyOrderParams()
            {
                Context = response.RequestId,
                OrderNum = parameters.OrderId,
                Account = rAccount,
                Symbol = rSymbol.TradingSymbol ?? rSymbol.Symbol,
                Exchange = rSymbol.Exchange,

                OrderType = GetROrderTypeId(parameters.OrderTypeId),
                Qty = (int)parameters.Quantity,
                QtyFlag = true,
                Duration = GetOrderDuration(parameters.TimeInForce),
                UserMsg = parameters.Comment,

                EntryType = Constants.ORDER_ENTRY_TYPE_AUTO,
            };

            // Only the price fields the order type uses are filled in; an unrecognised type
            // returns an error before the engine is called.
            switch (parameters.OrderTypeId)
            {
                case "Limit":
                    nParams.Price = parameters.Price;
                    break;
                case "Stop":
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    break;
                case "StopLimit":
                    nParams.Price = parameters.Price;
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    break;
                case "MarketIfTouched":
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    nParams.TriggerExchange = rSymbol.Exchange;
                    nParams.TriggerSymbol = rSymbol.Symbol;
                    break;
                case "LimitIfTouched":
                    nParams.Price = parameters.Price;
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    nParams.TriggerExchange = rSymbol.Exchange;
                    nParams.TriggerSymbol = rSymbol.Symbol;
                    break;
                case "Tr.stop":
                    {
                        nParams.TrailByTicksFlag = true;
                        nParams.TrailByTicks = (int)parameters.TrailOffset;
                        // For a trailing stop the trigger is seeded from the last cached quote:
                        // the ask plus the offset for a buy, the bid with the negated offset for a
                        // sell. Without a cached quote no trigger price is set.
                        if (this.lastQuotesCache.TryGetValue(sym, out var lastQuote))
                            nParams.TriggerPrice = parameters.Side == Side.Buy ? parameters.Symbol.CalculatePrice(lastQuote.Ask, parameters.TrailOffset) : parameters.Symbol.CalculatePrice(lastQuote.Bid, -parameters.TrailOffset);
                        break;
                    }
                case "Market":
                    break;
                default: return TradingOperationResult.CreateError(parameters.RequestId, "Unknown order type " + parameters.OrderTypeId);
            }

            DebugLog($"Modify order {nParams.Format()}", "ModifyOrder");

            lock (this.tradingOperationLocker)
                this.oEngine.modifyOrder(nParams);

            // Waits up to 30 seconds or until the caller's token is cancelled. A null response
            // counts as a timeout below.
            bool success = response.WaitForResponse(TimeSpan.FromSeconds(30), parameters.CancellationToken);

            this.responcesCache.TryRemove(response.RequestId, out _);

            if (!success || response.Response == null)
            {
                DebugLog($"Modify order failed. Success = {success}; Response = {response.Response} (Time out)", "ModifyOrder");
                return TradingOperationResult.CreateError(parameters.RequestId, "Time out");
            }

            DebugLog($"Modify order success. Success = {success}; Response = {response.Response}", "ModifyOrder");
            return TradingOperationResult.CreateSuccess(parameters.RequestId, response.Response);
        }
    }
}
