/*
 * Treats an order request as margin when its additional parameters hold a true margin flag, or
 * when its order type is stop-limit or stop-market.
 */
using Newtonsoft.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PrinoZo.Extensions;

public static class OrderRequestParametersExtensions
{
    public static bool IsMargin(this OrderRequestParameters parameters)
    {
        return parameters.AdditionalParameters.GetValue<bool>(SoldeZaConstant.MarginPropertyKey) ||
               parameters.OrderTypeId == SoldeZaConstant.StopLimit ||
               parameters.OrderTypeId == SoldeZaConstant.StopMarket;
    }
}
