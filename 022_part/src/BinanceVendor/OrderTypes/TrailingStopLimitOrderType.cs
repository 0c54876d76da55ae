/*
 * Trailing stop-limit type that adds a trailing delta setting only for symbols flagged as allowing
 * it, and keeps that setting's bounds in step with the chosen side. The bounds come from the
 * vendor's cached symbol filters and the last traded price. The current trigger price is compared
 * with that last price to choose between a take-profit and a stop-loss direction. A secondary
 * limit type that only renames the Binance limit type sits beside it.
 */
using System.Collections.Generic;
using System.Linq;
using BinanceAPI.Models.MarketData;
using BinanceVendor.Common;
using BinanceVendor.Resources;
using TradingPlatform.BusinessLayer;

namespace BinanceVendor.OrderTypes
{
    class TrailingStopLimitOrderType : BinanceStopLimitOrderType
    {
        /// <summary>
        /// Kept here as well because the parent's vendor field is private; it gives access to the
        /// symbol, ticker and ticker-source caches.
        /// </summary>
        private readonly BinanceTradingVendor vendor;

        public override string Id => Strings.TrailingStopLimitOrderTypeId();

        public override string Name => loc.key(Strings.TrailingStopLimitOrderTypeNameKey());

        public override OrderTypeBehavior Behavior => OrderTypeBehavior.TrailingStop;

        public TrailingStopLimitOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
            this.vendor = vendor;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, Utils.FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings);

            Symbol symbol = parameters.Symbol;
            // Any of these cases returns the base settings unchanged: no symbol, no flag item, a
            // value that does not parse as a bool, or false. The string cast throws if Value holds
            // another type.
            if (symbol is null
                || !symbol.AdditionalInfo.TryGetItem(Strings.TrailingStopAllowedInfoKey(), out AdditionalInfoItem infoItem)
                || !bool.TryParse((string)infoItem.Value, out bool allowed)
                || !allowed)
                return result;

            result.AddTrailingDeltaOption(90, 0d);

            // The relation is attached only if the item added above is found as a double setting.
            var trailingDelta = result.GetItemByName(Strings.TrailingDeltaSettingName()) as SettingItemDouble;
            if (trailingDelta is not null)
            {
                // Whenever the side setting changes, the bounds are recomputed from the trigger
                // price now in the list, and the callback returns whatever
                // UpdateTrailingDeltaLimits returns.
                trailingDelta.Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback>
                {
                    [Strings.SideSettingName()] = (sideItem, dependentItem) =>
                    {
                        Side side = sideItem.GetValue<Side>();
                        double triggerPrice = result.GetValue<double>(new[] { Strings.TriggerPriceSettingName() });
                        return UpdateTrailingDeltaLimits(parameters.SymbolId, side, triggerPrice, trailingDelta);
                    }
                });
            }

            return result;
        }

        private bool UpdateTrailingDeltaLimits(string symbolId, Side side, double triggerPrice, SettingItemDouble trailingDelta)
        {
            // Returns false without changing the bounds if the symbol is not in the cache.
            if (!vendor.Cache.Symbols.TryGetValue(symbolId, out BinanceSymbol binanceSymbol))
                return false;

            decimal lastPrice = decimal.Zero;

            // The tickers cache is tried first, then the ticker-source snapshot is searched; a
            // missing ticker or a zero last price also returns false.
            if (!vendor.Cache.Tickers.TryGetValue(symbolId, out BinanceTicker ticker) && vendor.Cache.TickerSource.TryGetData(out BinanceTicker[] tickers))
                ticker = tickers.FirstOrDefault(t => t.Symbol == symbolId);

            if (ticker is not null)
                lastPrice = ticker.LastPrice.GetValueOrDefault();

            if (lastPrice == decimal.Zero)
                return false;

            // Example: a buy with trigger 95 and last price 100 is take-profit, while a trigger of
            // 100 or more is stop-loss; for a sell, only a trigger above the last price is
            // take-profit.
            string direction = side == Side.Buy
                ? ((decimal)triggerPrice < lastPrice ? Strings.TakeProfitDirection() : Strings.StopLossDirection())
                : ((decimal)triggerPrice > lastPrice ? Strings.TakeProfitDirection() : Strings.StopLossDirection());

            // Buy stop-loss and sell take-profit take both bounds from the above-side filters, and
            // the other two cases take both from the below-side filters.
            long minimum = direction == Strings.StopLossDirection() && side == Side.Buy || direction == Strings.TakeProfitDirection() && side == Side.Sell
                ? SymbolFilters.GetMinTrailingAboveDelta(binanceSymbol)
                : SymbolFilters.GetMinTrailingBelowDelta(binanceSymbol);

            long maximum = direction == Strings.StopLossDirection() && side == Side.Sell || direction == Strings.TakeProfitDirection() && side == Side.Buy
                ? SymbolFilters.GetMaxTrailingBelowDelta(binanceSymbol)
                : SymbolFilters.GetMaxTrailingAboveDelta(binanceSymbol);

            // Filter values are divided by 100, so a filter of 10 becomes 0.1 in the setting.
            trailingDelta.Minimum = minimum / 100d;
            trailingDelta.Maximum = maximum / 100d;

            return true;
        }
    }

    /// <summary>
    /// Limit type with its own Id and Name; settings and validation come unchanged from the Binance
    /// limit type.
    /// </summary>
    class SecondaryLimitOrderType : BinanceLimitOrderType
    {
        public override string Id => Strings.SecondaryLimitOrderTypeId();

        public override string Name => Strings.SecondaryLimitOrderTypeName();

        public SecondaryLimitOrderType(BinanceTradingVendor vendor, params TimeInForce[] allowedTimeInForce) : base(vendor, allowedTimeInForce)
        {
        }
    }
}
