/*
 * Builds the extra order-form settings for derivative stop and stop-limit orders.
 * DerivativeOrderSettings holds static helpers, told apart by their parameter types, and each
 * appends one or two localized setting items to the given list. The two order types call them from
 * GetOrderSettings after the base settings. Some items are added only when the symbol lookup
 * through the cache succeeds, when the symbol is not a swap, or when the cache's second check on
 * the product passes.
 */
using System.Collections.Generic;
using KuCoinVendor.API.DerivativeExchange;
using 냬;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace KuCoinVendor.API.DerivativeExchange
{
    #region BSettings

    internal class DerivativeOrderSettings
    {
        internal const string TradeMode = "TradeMode";
        internal const string Hidden = "Hidden";
        internal const string VisibleSize = "VisibleSize";
        internal const string Iceberg = "Iceberg";
        internal const string Leverage = "Leverage";
        internal const string StopPriceType = "StopPriceType";
        internal const string SpotMarginType = "SpotMarginType";

        /// <summary>
        /// Appends a boolean whose enability relation points at the item with id a.ai.냃(), value
        /// false. The next overload creates that item with a relation pointing back, so each of the
        /// two booleans depends on the other.
        /// </summary>
        internal static void AddSettings(IList<SettingItem> settings, bool defaultValue = false, int sortIndex = 0)
        {
            var items = settings;
            SettingItemBoolean item = new SettingItemBoolean(a.ai.냿(), defaultValue, sortIndex);
            item.Text = loc._(a.ai.낫());
            item.Relation = new SettingItemRelationEnability(a.ai.냃(), false);
            items.Add(item);
        }
        internal static void AddSettings(IList<SettingItem> settings, bool defaultValue = false, double defaultSize = 0, int sortIndex = 0)
        {
            var items = settings;
            SettingItemBoolean flagItem = new SettingItemBoolean(a.ai.냃(), defaultValue, sortIndex);
            flagItem.Text = loc._(flagItem.Id);
            flagItem.Relation = new SettingItemRelationEnability(a.ai.냿(), false);
            items.Add(flagItem);
            // The size item's visibility relation points at the flag item with value true, and it
            // shares the same sortIndex.
            var sizeItems = settings;
            SettingItemDouble sizeItem = new SettingItemDouble(a.ai.냒(), defaultSize, sortIndex);
            sizeItem.Text = loc._(a.ai.넇());
            sizeItem.Relation = new SettingItemRelationVisibility(a.ai.냃(), true);
            sizeItems.Add(sizeItem);
        }
        internal static void AddSettings(IList<SettingItem> settings, int sortIndex = 0)
        {
            var items = settings;
            SettingItemString item = new SettingItemString(a.ai.냾(), string.Empty, sortIndex);
            item.Text = loc._(item.Id);
            items.Add(item);
        }
        /// <summary>
        /// Integer item limited to 1 through maxValue in steps of 1. With maxValue 100 and
        /// defaultValue 10 it starts at 10 and allows 1 to 100.
        /// </summary>
        internal static void AddSettings(IList<SettingItem> settings, int maxValue, int defaultValue, int sortIndex = 0)
        {
            var items = settings;
            SettingItemInteger item = new SettingItemInteger(a.ai.낻(), defaultValue, sortIndex);
            item.Minimum = 1;
            item.Maximum = maxValue;
            item.Increment = 1;
            item.Text = loc._(item.Id);
            items.Add(item);
        }
        internal static void AddSettings(IList<SettingItem> settings, 냬냔 defaultValue = 냬냔.냃냎, int sortIndex = 0)
        {
            var items = settings;
            // The default SelectItem carries the enum cast to int, and the options are numbered 0,
            // 1 and 2, so the default lines up with the option of the same number.
            SettingItemSelectorLocalized item = new SettingItemSelectorLocalized(a.ai.낖(), new SelectItem(a.ai.냀(), (int)defaultValue), new List<SelectItem> { new SelectItem(a.ai.넃(), 0), new SelectItem(a.ai.냔(), 1), new SelectItem(a.ai.냦(), 2) }, sortIndex);
            item.Text = loc._(a.ai.냳());
            items.Add(item);
        }
        internal static void AddOptionSetting(IList<SettingItem> settings, bool defaultValue = false, int sortIndex = 0)
        {
            var items = settings;
            SettingItemBoolean item = new SettingItemBoolean(a.ai.넋(), defaultValue, sortIndex);
            item.Text = loc._(a.ai.냍());
            items.Add(item);
        }
        internal static void AddSettings(IList<SettingItem> settings, 냬냦 defaultValue = 냬냦.냃냯, int sortIndex = 0)
        {
            var items = settings;
            // Same pattern with two options, numbered 0 and 1.
            SettingItemSelectorLocalized item = new SettingItemSelectorLocalized(a.ai.냝(), new SelectItem(a.ai.냀(), (int)defaultValue), new List<SelectItem> { new SelectItem(a.ai.냉(), 0), new SelectItem(a.ai.냰(), 1) }, sortIndex);
            item.Text = loc._(a.ai.넆());
            items.Add(item);
        }
    }

    #endregion
    #region CStopLimit

    internal class DerivativeStopLimitOrderType : StopLimitOrderType
    {
        private readonly 납.납냤 symbolCache;
        public DerivativeStopLimitOrderType(납.납냤 cache, params TimeInForce[] allowedTimeInForce): base(allowedTimeInForce)
        {
            Usage = OrderTypeUsage.All;
            symbolCache = cache;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // When this lookup returns false, only the three trailing settings are added.
            if (((냬냪)symbolCache).낿(parameters.SymbolId, out var product))
            {
                // Swap symbols skip the three-option selector and the option boolean.
                if (parameters.Symbol.SymbolType != SymbolType.Swap)
                {
                    DerivativeOrderSettings.AddSettings(settings, 냬냔.냃냎, 0);
                    DerivativeOrderSettings.AddOptionSetting(settings, false, 0);
                }
                if (symbolCache.낿(product))
                {
                    DerivativeOrderSettings.AddSettings(settings, 냬냦.냃냯, 0);
                }
            }
            // Overloads resolve by argument types. False with 0 picks the single boolean, and
            // false with 0d and 0 picks the boolean-plus-size pair. A lone 0 picks the string
            // item, because an exact int match beats converting 0 to either enum.
            DerivativeOrderSettings.AddSettings(settings, false, 0);
            DerivativeOrderSettings.AddSettings(settings, false, 0d, 0);
            DerivativeOrderSettings.AddSettings(settings, 0);
            return settings;
        }
    }
    #endregion

    #region CStop

    internal class DerivativeStopOrderType : StopOrderType
    {
        private readonly 납.납냤 symbolCache;
        public DerivativeStopOrderType(납.납냤 cache, params TimeInForce[] allowedTimeInForce): base(allowedTimeInForce)
        {
            Usage = OrderTypeUsage.All;
            symbolCache = cache;
        }

        public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
        {
            var settings = base.GetOrderSettings(parameters, formatSettings);
            // Stop orders add the same selectors as stop-limit orders but not the option boolean,
            // and they end with only the string item.
            if (((냬냪)symbolCache).낿(parameters.SymbolId, out var product))
            {
                if (parameters.Symbol.SymbolType != SymbolType.Swap)
                {
                    DerivativeOrderSettings.AddSettings(settings, 냬냔.냃냎, 0);
                }
                if (symbolCache.낿(product))
                {
                    DerivativeOrderSettings.AddSettings(settings, 냬냦.냃냯, 0);
                }
            }
            DerivativeOrderSettings.AddSettings(settings, 0);
            return settings;
        }
    }
    #endregion
}
