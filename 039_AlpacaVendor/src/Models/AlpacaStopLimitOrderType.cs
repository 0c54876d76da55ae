/*
 * A stop-limit order type that adds the string setting to the base settings. It validates by
 * running the base checks and, if they report no error, the stop-loss/take-profit exclusivity
 * check.
 */
using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace AlpacaVendor.Models
{
    public class AlpacaStopLimitOrderType
        : StopLimitOrderType
    {
        public
            AlpacaStopLimitOrderType(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
        }

        public override string Id => a.g.넏();

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // Only the string item, with sort index 20, is added; no flag item is added here.
            return base.GetOrderSettings(parameters, formatSettings)
                .AddStringSetting(20);
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            ValidateResult validateResult = base.ValidateOrderRequestParameters(parameters);
            if (validateResult.State == ValidateState.Error)
            {
                return validateResult;
            }
            // A base error returns before this line. Otherwise the result becomes NotValid only
            // when both the stop-loss and take-profit lists have items.
            validateResult = SlTpValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
