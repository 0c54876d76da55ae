/*
 * Stop-limit order type that keeps the base order form unchanged and adds only the margin rule,
 * checked before the base stop-limit validation. The allowed pairs set is the caller's, held by
 * reference.
 */
using PrinoZo.Extensions;
using TradingPlatform.BusinessLayer;

namespace PrinoZo.OrderTypes;

public class SoldeZaStopLimitOrderType : StopLimitOrderType
{
    private readonly HashSet<string> allowedMarginPairs;

    public SoldeZaStopLimitOrderType(HashSet<string> marginPairs, params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        allowedMarginPairs = marginPairs;
    }

    public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
    {
        var marginCheck = Misc.MarginSettingsHelper.ValidateMargin(parameters, allowedMarginPairs);
        // Only a request that passes the margin rule goes on to the base checks.
        if (marginCheck.State != ValidateState.Valid)
        {
            return marginCheck;
        }

        return base.ValidateOrderRequestParameters(parameters);
    }
}
