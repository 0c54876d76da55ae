/*
 * Stop order type offered for every usage that accepts only the time-in-force values passed in,
 * with the shared comment field added to the base stop settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace miriNexV20Vendor.OrderTypes;

internal class miriNexStopOrderType : StopOrderType
{
    public miriNexStopOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
    {
        Usage = OrderTypeUsage.All;
    }

    public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
    {
        // The base list is extended in place, so the comment comes after every standard stop
        // setting.
        var settings = base.GetOrderSettings(parameters, formatSettings);
        miriNexOrderTypeHelper.AddComment(settings);
        return settings;
    }
}
