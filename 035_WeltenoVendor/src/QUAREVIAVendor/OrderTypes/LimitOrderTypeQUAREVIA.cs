/*
 * Extends the platform's limit order type for QUAREVIA by adding an "Algorithmic" selector and
 * extra setting groups to the order form, and by adding a bracket check to validation.
 * GetOrderSettings starts from the base settings, appends the selector and moves Price. It then
 * appends trail, iceberg and shared settings from OrderSettingForAllQUAREVIAOrderTypes.
 * ValidateOrderRequestParameters runs the base rules first and reaches QUAREVIABracketsValidator
 * only when they do not fail.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace QUAREVIAVendor.OrderTypes
{
    class LimitOrderTypeQUAREVIA : LimitOrderType
    {
        public LimitOrderTypeQUAREVIA(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // The numbers are the selector values; the market order type reuses 0, 1, 3 and 8 for
            // the same names.
            var options = new List<SelectItem>
            {
                new(loc._("None"), 0),
                new(loc._("AON"), 1),
                new(loc._("ICEBERG"), 2),
                new(loc._("QT"), 3),
                new(loc._("TRAIL"), 4),
                new(loc._("FUNARI"), 5),
                new(loc._("MIT"), 6),
                new(loc._("MLM"), 7),
                new(loc._("POSTONLY"), 8),
            };

            // The default selection is the first entry, None with value 0.
            settings.Add(new SettingItemSelectorLocalized("Algorithmic", options.FirstOrDefault(), options, 0) { Text = loc._("Algorithmic"), SortIndex = 10 });

            var priceSettingsItem = settings.FirstOrDefault(x => x.Name == "Price");
            // Index 14 puts Price after the selector's index 10; if the base settings have no
            // Price item, the order is left as it is.
            if (priceSettingsItem != null)
                priceSettingsItem.SortIndex = 14;

            // The trail and iceberg builders both receive the same option list that backs the
            // selector above.
            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetTrailSettings(parameters, options));
            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetIcebergSettings(parameters, options));
            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetOrderSettings(parameters));
            
            return settings;
        }

        public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
        {
            var validateResult = base.ValidateOrderRequestParameters(parameters);

            if (validateResult.State == ValidateState.Fail)
            {
                return validateResult;
            }

            // Any non-failing base result is replaced here, so the returned state comes from the
            // bracket pairing check alone.
            validateResult = QUAREVIABracketsValidator.Validate(
                parameters.StopLossItems,
                parameters.TakeProfitItems);

            return validateResult;
        }
    }
}
