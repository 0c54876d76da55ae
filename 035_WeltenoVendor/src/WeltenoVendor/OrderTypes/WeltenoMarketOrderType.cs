/*
 * A market order type whose settings form adds a Comment field and the shared cancel-after
 * settings, and whose validation layers the bracket check over the base checks.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor.OrderTypes
{
    internal sealed class WeltenoMarketOrderType : MarketOrderType
    {
        public WeltenoMarketOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settingItems = base.GetOrderSettings(parameters, formatSettings);
            settingItems.Add(new SettingItemString("Comment", string.Empty) { SortIndex = 30 });
            // No convert-to-market settings are added here, unlike the limit and stop order types.
            settingItems.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return settingItems;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            // Only a failing base result short-circuits; any other state yields to the bracket
            // validator's result.
            if (validateResult.State == ValidateState.Fail)
                return validateResult;
            validateResult = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
