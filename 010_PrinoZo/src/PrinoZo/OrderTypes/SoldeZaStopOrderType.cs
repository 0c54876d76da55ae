/*
 * Stop order type that keeps the base order form and adds only the margin rule, which runs before
 * the base stop validation. The allowed pairs set is the caller's, held by reference.
 */
using PrinoZo.Extensions;
using TradingPlatform.BusinessLayer;

namespace PrinoZo.OrderTypes;

public class SoldeZaStopOrderType : StopOrderType
{
    private readonly HashSet<string> allowedMarginPairs;

    public SoldeZaStopOrderType(HashSet<string> marginPairs, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        allowedMarginPairs = marginPairs;
    }

    public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
    {
        var marginCheck = Misc.MarginSettingsHelper.ValidateMargin(parameters, allowedMarginPairs);
        // A margin failure is returned without running the base checks.
        if (marginCheck.State != ValidateState.Valid)
        {
            return marginCheck;
        }

        return base.ValidateOrderRequestParameters(parameters);
    }
}
