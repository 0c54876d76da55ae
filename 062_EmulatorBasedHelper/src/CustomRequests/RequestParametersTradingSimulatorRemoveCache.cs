/*
 * ExecuteCustom request carrying no data, so receivers recognise it by class.
 */
using TradingPlatform.BusinessLayer;

namespace EmulatorBasedHelper.CustomRequests;

public class RequestParametersTradingSimulatorRemoveCache : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
}
