/*
 * Defines the market order type for this connector. It takes the time-in-force values given at
 * construction, and when asked for order settings it returns the base market settings followed by
 * OrderSettingsHelper items.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DeribitVendor.API
{
    internal class DeribitMarketOrderType : MarketOrderType
    {
        public DeribitMarketOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(
                OrderSettingsHelper.GetAdditionalSettings(parameters));
            return settings;
        }
    }
}
