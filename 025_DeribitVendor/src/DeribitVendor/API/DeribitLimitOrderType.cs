/*
 * Defines the limit order type for this connector. It takes the time-in-force values given at
 * construction, and when asked for order settings it returns the base limit settings followed by
 * the items from OrderSettingsHelper.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DeribitVendor.API
{
    internal class DeribitLimitOrderType : LimitOrderType
    {
        public DeribitLimitOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(
                OrderSettingsHelper.GetAdditionalSettings(parameters)
            );
            return settings;
        }
    }
}
