/*
 * A limit order type whose settings form adds a free-text Comment plus the shared
 * convert-to-market and cancel-after settings, and whose validation runs the base checks before
 * the bracket check.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor.OrderTypes
{
    internal sealed class WeltenoLimitOrderType : LimitOrderType
    {
        public WeltenoLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settingItems = base.GetOrderSettings(parameters, formatSettings);
            // The comment starts as an empty string and is added ahead of the two shared setting
            // lists.
            settingItems.Add(new SettingItemString("Comment", string.Empty) { SortIndex = 30 });
            settingItems.AddRange(OrderSettingForWeltenoConvertToMarket.GetOrderSettings());
            settingItems.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return settingItems;
        }
        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            // A base failure returns at once; any other base result is replaced by the bracket
            // result, so the stop-loss and take-profit items decide the outcome.
            if (validateResult.State == ValidateState.Fail)
                return validateResult;
            validateResult = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
