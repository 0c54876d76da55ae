/*
 * Extends the platform's market order type for QUAREVIA with a smaller "Algorithmic" selector and
 * the shared QUAREVIA settings. It also adds the same bracket check to validation as the limit
 * type. Unlike the limit type, it adds no trail or iceberg settings and leaves the position of
 * Price unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace QUAREVIAVendor.OrderTypes
{
    class MarketOrderTypeQUAREVIA : MarketOrderType
    {
        #region Constructors
        public MarketOrderTypeQUAREVIA(params TimeInForce[] allowedTimeInForce) : base(allowedTimeInForce)
        {
        }
        #endregion

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // There are only four choices. Their values 0, 1, 3 and 8 keep the numbering of the
            // limit order list, so the gaps are expected.
            var options = new List<SelectItem>
            {
                new(loc._("None"), 0),
                new(loc._("AON"), 1),
                new(loc._("QT"), 3),
                new(loc._("POSTONLY"), 8),
            };

            settings.Add(new SettingItemSelectorLocalized("Algorithmic", options.FirstOrDefault(), options, 0) { Text = loc._("Algorithmic"), SortIndex = 10 });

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

            // Runs only when base validation has not failed, and its result replaces the base one.
            validateResult = QUAREVIABracketsValidator.Validate(
                parameters.StopLossItems, 
                parameters.TakeProfitItems);

            return validateResult;
        }
    }
}
