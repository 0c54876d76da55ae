/*
 * Limit order type offered for trading and order creation, whose settings list is passed through
 * miriNexOrderTypeHelper.AddComment after the base settings are built.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace miriNexV20Vendor.OrderTypes
{
    class miriNexLimitOrderType : LimitOrderType
    {
        public miriNexLimitOrderType(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
            this.Usage = OrderTypeUsage.Trading | OrderTypeUsage.CreateOrder;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            miriNexOrderTypeHelper.AddComment(settings);
            return settings;
        }
    }
}
