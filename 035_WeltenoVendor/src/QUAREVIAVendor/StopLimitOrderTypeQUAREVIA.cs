/*
 * Extends the platform stop-limit type with QUAREVIA settings and bracket checks. GetOrderSettings
 * starts from the base list, adds the Algorithmic selector, re-sorts the two prices, then appends
 * trail, iceberg and comment items from the shared helper class. Validation runs the base checks
 * first and, unless they report an error, returns the brackets validator's result in their place,
 * so a non-error base result is not kept.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using QUAREVIAVendor.OrderTypes;

namespace QUAREVIAVendor
{
    /// <summary>
    /// Stop-limit order type for QUAREVIA. It offers the full algorithmic list, including ICEBERG, so
    /// both the trailing and the iceberg settings can be resolved.
    /// </summary>
    class StopLimitOrderTypeQUAREVIA : StopLimitOrderType
    {
        public StopLimitOrderTypeQUAREVIA(params TimeInForce[] allowedTimeInForce)
            : base(allowedTimeInForce)
        {
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);

            // The helpers look up the TRAIL and ICEBERG entries in this list, so removing either
            // makes them throw. None comes first and is the selector's default, which keeps every
            // trail and iceberg item hidden at the start.
            var algorithmicSettingItems = new List<SelectItem>
            {
                new SelectItem(loc._("None"), (int)AlgorithmOrderType.None),
                new SelectItem(loc._("AON"), (int)AlgorithmOrderType.AllOrNone),
                new SelectItem(loc._("ICEBERG"), (int)AlgorithmOrderType.Iceberg),
                new SelectItem(loc._("QT"), (int)AlgorithmOrderType.QT),
                new SelectItem(loc._("TRAIL"), (int)AlgorithmOrderType.Trailing),
                new SelectItem(loc._("FUNARI"), (int)AlgorithmOrderType.Funari),
                new SelectItem(loc._("MIT"), (int)AlgorithmOrderType.Mit),
                new SelectItem(loc._("MLM"), (int)AlgorithmOrderType.Mlm),
                new SelectItem(loc._("POSTONLY"), (int)AlgorithmOrderType.Plus),
            };

            settings.Add(new SettingItemSelectorLocalized(OrderSettingForAllQUAREVIAOrderTypes.SETTING_NAME_ALGORITHMIC, algorithmicSettingItems.FirstOrDefault(), algorithmicSettingItems)
            {
                Text = loc._(OrderSettingForAllQUAREVIAOrderTypes.SETTING_NAME_ALGORITHMIC),
                SortIndex = 10,
            });

            // Moves the limit price to 14 and the trigger price to 15, among the QUAREVIA settings,
            // which start at 10.
            var priceItem = settings.FirstOrDefault(x => x.Name == "Price");
            // A base list without a Price item is left as it is rather than failing.
            if (priceItem != null) priceItem.SortIndex = 14;

            var triggerPriceItem = settings.FirstOrDefault(x => x.Name == "TriggerPrice");
            if (triggerPriceItem != null) triggerPriceItem.SortIndex = 15;

            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetTrailSettings(parameters, algorithmicSettingItems));
            // Iceberg quantities are seeded from parameters.Quantity, so both start equal to the
            // full order size.
            settings.AddRange(OrderSettingForAllQUAREVIAOrderTypes.GetIcebergSettings(parameters, algorithmicSettingItems));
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

            // Brackets are checked only after the base checks pass; the stop-loss and take-profit
            // lists go to the validator as given.
            validateResult = QUAREVIABracketsValidator.Validate(parameters.StopLossItems, parameters.TakeProfitItems);

            return validateResult;
        }
    }
}
