/*
 * Supplies the trigger settings for Welteno touched orders: a comparison operator and the price
 * type to compare against. It copies the chosen values onto OrderParams, together with the order's
 * own exchange and symbol as the trigger instrument. Both selectors are found again by the keys
 * "TriggerCmpOperator" and "TriggerPriceId", so these names must match in both methods.
 */
using System.Collections.Generic;
using System.Linq;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;

namespace WeltenoVendor.OrderTypes
{
    internal static class OrderSettingForWeltenoTouchOrderTypes
    {
        #region Public Methods

        internal static IList<SettingItem> GetOrderSettings()
        {
            // Items are ordered by label, not by value. Each uint value is later cast straight to
            // CmpOperator, so it must match that enum's numbers. FirstOrDefault makes EqualTo (1)
            // the default.
            var operatorsList = new List<SelectItem>()
            {
                new SelectItem(TradingPlatform.BusinessLayer.loc._("EqualTo"), 1u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("GreaterThan"), 3u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("GreaterThanOrEqualTo"), 5u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("LessThan"), 2u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("LessThanOrEqualTo"), 4u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("None"), 0u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("NotEqualTo"), 6u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("NotGreaterThan"), 7u),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("NotLessThan"), 8u),
            };

            // The first entry, Ask, becomes the default price type.
            var priceIdList = new List<SelectItem>()
            {
                new SelectItem(TradingPlatform.BusinessLayer.loc._("Ask"), Constants.PRICE_ID_BEST_ASK),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("Bid"), Constants.PRICE_ID_BEST_BID),
                new SelectItem(TradingPlatform.BusinessLayer.loc._("Trade"), Constants.PRICE_ID_TRADE),
            };

            var settings = new List<SettingItem>();

            settings.Add(new SettingItemSelectorLocalized("TriggerCmpOperator", operatorsList.FirstOrDefault(), operatorsList) 
            {
                Text = TradingPlatform.BusinessLayer.loc._("Compare operator"),
                SortIndex = 10,
            });
            settings.Add(new SettingItemSelectorLocalized("TriggerPriceId", priceIdList.FirstOrDefault(), priceIdList)
            {
                Text = TradingPlatform.BusinessLayer.loc._("Compare price type"),
                SortIndex = 20,
            });

            return settings;
        }

        internal static void FillTouchedOrderParameters(OrderRequestParameters parameters, OrderParams orderParameters, RefDataInfo rSymbol)
        {
            // The trigger always watches the same instrument as the order itself.
            orderParameters.TriggerExchange = rSymbol.Exchange;
            orderParameters.TriggerSymbol = rSymbol.Symbol;

            if (parameters.AdditionalParameters.GetItemByPath("TriggerCmpOperator") is SettingItemSelectorLocalized selectorTriggerCmpOperator)
            {
                // Unboxing to uint succeeds only because the list stores uint literals such as 1u;
                // a boxed int would throw InvalidCastException here.
                orderParameters.TriggerCmpOperator = (CmpOperator)(uint)((SelectItem)selectorTriggerCmpOperator.Value).Value;
            }

            if (parameters.AdditionalParameters.GetItemByPath("TriggerPriceId") is SettingItemSelectorLocalized selectorTriggerPriceId)
            {
                // The same unboxing rule applies here: the stored price ids must be boxed int
                // values.
                orderParameters.TriggerPriceId = (int)((SelectItem)selectorTriggerPriceId.Value).Value;
            }
        }

        #endregion Public Methods
    }
}
