/*
 * A stop order type whose settings form carries the base items, a Comment field, and the shared
 * convert-to-market and cancel-after settings, with validation that ends in the bracket check.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor.OrderTypes
{
    internal sealed class WeltenoStopOrderType : StopOrderType
    {
        public WeltenoStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settingItems = base.GetOrderSettings(parameters, formatSettings);
            settingItems.Add(new SettingItemString("Comment", string.Empty) { SortIndex = 30 });
            // IList has no AddRange of its own, so these calls go through an extension method.
            settingItems.AddRange(OrderSettingForWeltenoConvertToMarket.GetOrderSettings());
            settingItems.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return settingItems;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            // A failed base check wins; any other base state is overwritten by the stop-loss and
            // take-profit check.
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            if (validateResult.State == ValidateState.Fail)
                return validateResult;
            validateResult = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
