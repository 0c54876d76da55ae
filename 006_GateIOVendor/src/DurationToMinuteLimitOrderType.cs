/*
 * A stop-limit order type that adds one integer setting, a duration in minutes, to the settings
 * that the base type builds.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using static GateIOVendor.Constants;

namespace GateIOVendor
{
    class DurationToMinuteLimitOrderType : StopLimitOrderType
    {
        public DurationToMinuteLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce) { }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // The base settings are built first, so the duration setting is added after them.
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // The setting starts at 1 and is bounded from 1 to 30; its label is localized from the
            // token, with the minute-unit description.
            settings.Add(new SettingItemInteger(API.Tokens.OrderRequest.DurationToMinute, 1)
            {
                Text = loc._(API.Tokens.OrderRequest.DurationToMinute, description: unit_of_time_amount_mintue),
                Minimum = 1,
                Maximum = 30
            });

            return settings;
        }
    }
}
