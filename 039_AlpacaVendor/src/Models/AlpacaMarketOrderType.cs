/*
 * A market order type that adds only the string setting to the base settings. It validates in two
 * steps: the base checks, then a rejection when stop-loss and take-profit items are both present.
 */
using AlpacaVendor.Internal;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace AlpacaVendor.Models
{
    public class AlpacaMarketOrderType
        : MarketOrderType
    {
        public
            AlpacaMarketOrderType(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
        }

        public override string Id => a.g.냚();

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            // Unlike AlpacaLimitOrderType, no flag item is added; the string item keeps sort index
            // 20.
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
            // A non-error base result is dropped here, and the SlTpValidator outcome is returned
            // in its place.
            validateResult = SlTpValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);
            return validateResult;
        }
    }
}
