/*
 * Limit order type that adds the margin toggle to the order form only when a new order is placed.
 * Its validation checks the margin rule first and runs the base limit checks only when that rule
 * passes.
 */
using PrinoZo.Extensions;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo.OrderTypes;

public class SoldeZaLimitOrderType : LimitOrderType
{
    /// <summary>
    /// The caller's set, held by reference and not copied, so later changes to it affect validation
    /// here.
    /// </summary>
    private readonly HashSet<string> allowedMarginPairs;

    public SoldeZaLimitOrderType(HashSet<string> marginPairs, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        allowedMarginPairs = marginPairs;
    }

    public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
    {
        var result = base.GetOrderSettings(parameters, formatSettings);

        // Other request types, such as modifying an order, keep the base form without the toggle.
        if (parameters.Type == RequestType.PlaceOrder)
        {
            Misc.MarginSettingsHelper.AddMarginSetting(result);
        }

        return result;
    }

    public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
    {
        var marginCheck = Misc.MarginSettingsHelper.ValidateMargin(parameters, allowedMarginPairs);
        // A margin failure is returned at once; for example, a margin order on a symbol outside
        // the set never reaches the base checks.
        if (marginCheck.State != ValidateState.Valid)
        {
            return marginCheck;
        }

        return base.ValidateOrderRequestParameters(parameters);
    }
}
