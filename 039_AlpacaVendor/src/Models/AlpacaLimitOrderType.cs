/*
 * A limit order type whose settings form adds a flag item and a string item after the base
 * settings. Validation runs the base checks first and then the stop-loss/take-profit check.
 */
using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace AlpacaVendor.Models
{
    public class AlpacaLimitOrderType
        : LimitOrderType
    {
        public
            AlpacaLimitOrderType(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
        }

        public override string Id => a.g.넁();

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // The flag gets sort index 10 and the string item 20, so of the two, the flag sorts
            // first.
            return base.GetOrderSettings(parameters, formatSettings)
                .AddFlagSetting(10)
                .AddStringSetting(20);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            if (validateResult.State == ValidateState.Error)
            {
                return validateResult;
            }
            // Only a base error ends validation early. Any other base result is replaced, not
            // merged, by the validator's outcome, which is Valid unless both item lists are
            // non-empty.
            validateResult = SlTpValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
