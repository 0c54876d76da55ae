/*
 * Defines a stop-market order type on top of the platform's stop order type. It replaces the
 * type's Id and display Name and, like the other order types here, appends OrderSettingsHelper
 * items to the base settings.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DeribitVendor.API
{
    internal class DeribitStopMarketOrderType : StopOrderType
    {
        public const string StopMarketTypeId = "StopMarket";

        /// <summary>
        /// Id comes from StringTable, not from the StopMarketTypeId constant. Name is localized
        /// within the order-type section.
        /// </summary>
        public override string Id => StringTable.StopMarketId();
        public override string Name => TradingPlatform.BusinessLayer.loc._(StringTable.StopMarketName(), null, StringTable.OrderTypeSection());

        public DeribitStopMarketOrderType(params TimeInForce[] timeInForces)
            : base(timeInForces)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            IList<SettingItem> settings = base.GetOrderSettings(parameters, formatSettings);
            settings.AddRange(
                OrderSettingsHelper.GetAdditionalSettings(parameters)
            );
            return settings;
        }
    }
}
