/*
 * Translates platform order requests into order-engine parameters, and maps sides, time-in-force
 * and order types between the two vocabularies. CreateOrderParams resolves the symbol, the account
 * and a trade route that matches the symbol's exchange and the account's FCM id, and throws on any
 * miss. It then fills the type-specific price fields and lets helper classes add touched,
 * convert-to-market and cancel-after settings. The caller's request id is stored as Context, and
 * PlaceMultiOrder turns the thrown exceptions into error results.
 */
using com.prideren.rapi;
using System;
using System.Collections.Concurrent;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WeltenoVendor.OrderTypes;
using WeltenoVendor.Extensions;

namespace WeltenoVendor
{
    public sealed partial class WeltenoVendor
    {
        private OrderParams CreateOrderParams(PlaceOrderRequestParameters parameters, long requestId)
        {
            // check symbol
            var sym = parameters.Symbol.Id;

            if (!this.rSymbolsCache.TryGetValue(sym, out RefDataInfo rsymbol))
                throw new Exception("Unknown symbol");

            // check account
            if (!this.rAccountsCache.TryGetValue(parameters.Account.Id, out AccountInfo rAccount))
                throw new Exception("Unknown account");

            // The first route whose exchange and FCM id both match is used; with no match the
            // order cannot be routed and an exception is thrown.
            var route = this.tradeRouteListInfo.TradeRoutes.FirstOrDefault(x => x.Exchange == rsymbol.Exchange && x.FcmId == rAccount.FcmId);
            if (route == null)
                throw new Exception("TradeRoute have not found");

            OrderParams nParams = new()
            {
                Context = requestId,
                Account = rAccount,
                Symbol = rsymbol.TradingSymbol ?? rsymbol.Symbol,
                Exchange = rsymbol.Exchange,

                OrderType = GetROrderTypeId(parameters.OrderTypeId),
                BuySellType = GetSide(parameters.Side),
                Qty = (int)parameters.Quantity,
                Duration = GetOrderDuration(parameters.TimeInForce),
                UserMsg = parameters.Comment,
                TradeRoute = route.TradeRoute,
                EntryType = Constants.ORDER_ENTRY_TYPE_AUTO,
            };

            // Each supported type sets only its own price fields before the helpers run, and the
            // touched types also get OrderSettingForWeltenoTouchOrderTypes settings ahead of the
            // convert-to-market ones. Market adds nothing, and any other type throws.
            switch (parameters.OrderTypeId)
            {
                case "Limit":
                    nParams.Price = parameters.Price;
                    OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                    break;
                case "Stop":
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                    break;
                case "StopLimit":
                    nParams.Price = parameters.Price;
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                    break;
                case "MarketIfTouched":
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    OrderSettingForWeltenoTouchOrderTypes.FillTouchedOrderParameters(parameters, nParams, rsymbol);
                    OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                    break;
                case "LimitIfTouched":
                    nParams.Price = parameters.Price;
                    nParams.TriggerPrice = parameters.TriggerPrice;
                    OrderSettingForWeltenoTouchOrderTypes.FillTouchedOrderParameters(parameters, nParams, rsymbol);
                    OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                    break;
                case "Tr.stop":
                    {
                        nParams.TrailingStop = true;
                        // Trailing follows the best ask for a buy and the best bid for a sell, and
                        // the trigger is seeded from the last cached quote in the same way as in
                        // ModifyOrder.
                        nParams.TrailByPriceId = parameters.Side == Side.Buy ? Constants.PRICE_ID_BEST_ASK : Constants.PRICE_ID_BEST_BID;
                        nParams.TrailByTicks = (int)parameters.TrailOffset;
                        if (this.lastQuotesCache.TryGetValue(sym, out var lastQuote))
                            nParams.TriggerPrice = parameters.Side == Side.Buy ? parameters.Symbol.CalculatePrice(lastQuote.Ask, parameters.TrailOffset) : parameters.Symbol.CalculatePrice(lastQuote.Bid, -parameters.TrailOffset);
                        OrderSettingForWeltenoConvertToMarket.FillTouchedOrderParameters(parameters, nParams);
                        break;
                    }
                case "Market":
                    break;
                default: throw new Exception("Unknown order type " + parameters.OrderTypeId);
            }

            // Cancel-after settings are applied to every accepted order type, after the
            // type-specific step.
            OrderSettingForWeltenoCancelAfter.FillTouchedOrderParameters(parameters, nParams);

            return nParams;
        }

        /// <summary>
        /// Throws for any side other than Buy or Sell, so no unmapped side reaches the engine.
        /// </summary>
        private static string GetSide(Side side)
        {
            return side switch
            {
                Side.Buy => Constants.BUY_SELL_TYPE_BUY,
                Side.Sell => Constants.BUY_SELL_TYPE_SELL,
                _ => throw new Exception("Unknown side"),
            };
        }

        /// <summary>
        /// Reverse mapping: only the sell code gives Side.Sell; any other string gives Side.Buy.
        /// </summary>
        internal static Side GetSide(string side)
        {
            return side == Constants.BUY_SELL_TYPE_SELL ? Side.Sell : Side.Buy;
        }

        /// <summary>
        /// Only Day, FillOrKill, GTC and IOC are mapped; any other time-in-force throws, and
        /// CreateOrderParams passes that exception on to its caller.
        /// </summary>
        private static string GetOrderDuration(TimeInForce tiff)
        {
            return tiff switch
            {
                TimeInForce.Day => Constants.ORDER_DURATION_DAY,
                TimeInForce.FillOrKill => Constants.ORDER_DURATION_FOK,
                TimeInForce.GTC => Constants.ORDER_DURATION_GTC,
                TimeInForce.IOC => Constants.ORDER_DURATION_IOC,
                _ => throw new Exception("Unsupported tiff"),
            };
        }

        /// <summary>
        /// Maps an engine order type back to a platform type id. A stop-market order becomes
        /// "Tr.stop" only when trailing is true, and external or unrecognised types fall back to
        /// "Market".
        /// </summary>
        private static string GetOrderTypeId(string orderType, bool trailing = false)
        {
            if (orderType == Constants.ORDER_TYPE_MARKET)
                return "Market";
            if (orderType == Constants.ORDER_TYPE_LIMIT)
                return "Limit";
            if (orderType == Constants.ORDER_TYPE_STOP_MARKET)
                return trailing ? "Tr.stop" : "Stop";
            if (orderType == Constants.ORDER_TYPE_STOP_LIMIT)
                return "StopLimit";
            if (orderType == Constants.ORDER_TYPE_MKT_IF_TOUCHED)
                return "MarketIfTouched";
            if (orderType == Constants.ORDER_TYPE_LMT_IF_TOUCHED)
                return "LimitIfTouched";
            if (orderType == Constants.ORDER_TYPE_EXTERNAL)
                return "Market";
            return "Market";
        }
    }
}
