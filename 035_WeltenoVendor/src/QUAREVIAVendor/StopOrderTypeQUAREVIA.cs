/*
 * Extends the platform stop order type in the same way as the stop-limit type, with a shorter
 * algorithm list. Its settings gain the Algorithmic selector, a re-sorted trigger price, and the
 * trail and comment items; the trail helper also adds the peg selector whenever the request's
 * order type has stop behavior. Validation returns a base error unchanged and otherwise returns
 * the brackets validator's result.
 */
using QUAREVIAVendor;
using QUAREVIAVendor.OrderTypes;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace QUAREVIAVendor
{
    /// <summary>
    /// Stop order type for QUAREVIA. It offers no ICEBERG choice, so iceberg settings are never
    /// requested here.
    /// </summary>
    class StopOrderTypeQUAREVIA : StopOrderType
    {
        public StopOrderTypeQUAREVIA(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        { }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // TRAIL must stay in this list because the trail helper calls First on it; ICEBERG,
            // FUNARI, MIT and MLM are left out. None is first and so the default.
            var algorithmicSettingItems = new List<SelectItem>
            {
                new SelectItem(loc._("None"), (int)AlgorithmOrderType.None),
                new SelectItem(loc._("AON"), (int)AlgorithmOrderType.AllOrNone),
                new SelectItem(loc._("QT"), (int)AlgorithmOrderType.QT),
                new SelectItem(loc._("TRAIL"), (int)AlgorithmOrderType.Trailing),
                new SelectItem(loc._("POSTONLY"), (int)AlgorithmOrderType.Plus)
            };

            settings.Add(new SettingItemSelectorLocalized(OrderSettingForAllQUAREVIAOrderTypes.SETTING_NAME_ALGORITHMIC, algorithmicSettingItems.FirstOrDefault(), algorithmicSettingItems)
            {
                Text = loc._(OrderSettingForAllQUAREVIAOrderTypes.SETTING_NAME_ALGORITHMIC),
                SortIndex = 10,
            });

            // Looks up TriggerPrice, the only price this type re-sorts, and gives it SortIndex 14.
            var priceItem = settings.FirstOrDefault(x => x.Name == "TriggerPrice");
            if (priceItem != null) priceItem.SortIndex = 14;

            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetTrailSettings(parameters, algorithmicSettingItems));
            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetOrderSettings(parameters));

            return settings;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            var validateResult = base.ValidateOrderRequestParameters(parameters);

            if (validateResult.State == ValidateState.Error)
            {
                return validateResult;
            }
            validateResult = QUAREVIABracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);

            return validateResult;
        }
    }
}
