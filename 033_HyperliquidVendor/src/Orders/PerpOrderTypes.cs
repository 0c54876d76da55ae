/*
 * Defines four perp order types: limit, market, stop-limit and stop. Each passes its allowed
 * time-in-force values to the platform base type and appends one reduce-only checkbox, off by
 * default, to the base order settings.
 */
using System.Collections.Generic;
using HyperliquidVendor.API.WS;
using TradingPlatform.BusinessLayer;

namespace HyperliquidVendor.Orders
{
    class PerpLimitOrder : LimitOrderType
    {
        /// <summary>
        /// params lets callers list the allowed time-in-force values or pass none; the array goes
        /// to the base unchanged.
        /// </summary>
        public PerpLimitOrder(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce) { }

        /// <summary>
        /// Appends to the list the base returns; each call adds a new reduce-only item, so no
        /// setting object is shared between order forms.
        /// </summary>
        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(HyperliquidOrderExtensions.CreateReduceOnlySetting());
            return settings;
        }
    }

    class PerpMarketOrder : MarketOrderType
    {
        public PerpMarketOrder(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce) { }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(HyperliquidOrderExtensions.CreateReduceOnlySetting());
            return settings;
        }
    }

    class PerpStopLimitOrder : StopLimitOrderType
    {
        public PerpStopLimitOrder(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce) { }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(HyperliquidOrderExtensions.CreateReduceOnlySetting());
            return settings;
        }
    }

    class PerpStopOrder : StopOrderType
    {
        public PerpStopOrder(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce) { }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(HyperliquidOrderExtensions.CreateReduceOnlySetting());
            return settings;
        }
    }
}
