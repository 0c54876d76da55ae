/*
 * A market-if-touched order type whose settings form adds the shared touch-order,
 * convert-to-market and cancel-after settings on top of the base items; unlike the other order
 * types here it adds no Comment field.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace WeltenoVendor.OrderTypes
{
    internal class WeltenoMarketIfTouchedOrderType : MarketIfTouchedOrderType
    {
        public WeltenoMarketIfTouchedOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var result = base.GetOrderSettings(parameters, formatSettings);
            result.AddRange(OrderSettingForWeltenoTouchOrderTypes.GetOrderSettings());
            result.AddRange(OrderSettingForWeltenoConvertToMarket.GetOrderSettings());
            result.AddRange(OrderSettingForWeltenoCancelAfter.GetOrderSettings());
            return result;
        }
        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            // Validation returns a base failure unchanged; otherwise the outcome is whatever the
            // bracket validator reports for the stop-loss and take-profit items.
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            if (validateResult.State == ValidateState.Fail)
                return validateResult;
            validateResult = WeltenoBracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
