/*
 * Market order type that adds the margin toggle to its form for every request, unlike the limit
 * type, which adds it only when placing. Validation applies the margin rule before the base market
 * checks.
 */
using PrinoZo.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo.OrderTypes;

public class SoldeZaMarketOrderType : MarketOrderType
{
    private readonly HashSet<string> allowedMarginPairs;

    public SoldeZaMarketOrderType(HashSet<string> marginPairs, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        allowedMarginPairs = marginPairs;
    }

    public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
    {
        var result = base.GetOrderSettings(parameters, formatSettings);
        // Added whatever parameters.Type is, so modify forms show the toggle too.
        Misc.MarginSettingsHelper.AddMarginSetting(result);

        return result;
    }

    public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
    {
        var marginCheck = Misc.MarginSettingsHelper.ValidateMargin(parameters, allowedMarginPairs);
        // Returns the margin failure before the base checks can run.
        if (marginCheck.State != ValidateState.Valid)
        {
            return marginCheck;
        }

        return base.ValidateOrderRequestParameters(parameters);
    }
}
