/*
 * A stop-limit order type that extends the base settings form with a Comment field, then the
 * shared convert-to-market and cancel-after items, and checks brackets after the base checks pass.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor.OrderTypes
{
    internal sealed class WeltenoStopLimitOrderType : StopLimitOrderType
    {
        public WeltenoStopLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settingItems = base.GetOrderSettings(parameters, formatSettings);
            // The Comment item is added before the shared lists, so it precedes them in the
            // returned list.
            settingItems.Add(new SettingItemString("Comment", string.Empty) { SortIndex = 30 });
            settingItems.AddRange(OrderSettingForWeltenoConvertToMarket.GetOrderSettings());
            settingItems.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return settingItems;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            // A base failure is returned as is; otherwise the bracket validator's result alone is
            // returned.
            if (validateResult.State == ValidateState.Fail)
                return validateResult;
            validateResult = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
