/*
 * ExecuteCustom request with no data; its class alone identifies it.
 */
using TradingPlatform.BusinessLayer;

namespace EmulatorBasedHelper.CustomRequests;

public class HistoryPlayerStepRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
}
