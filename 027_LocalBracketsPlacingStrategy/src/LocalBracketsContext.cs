/*
 * Holds the user's local stop-loss/take-profit configuration and converts it to and from the
 * platform's flat list of setting items. The Settings getter builds selectors for price
 * specification, closing order type, placement mode and closing quantity. It then appends the
 * items of the stop-loss, take-profit and tier sub-settings, tagging each with a separator group
 * key; the setter reads the selectors back and routes items to each sub-settings object by that
 * key. FormatSettings turns the enabled brackets into a short text line and needs
 * InitialParameters set first, because it reads the symbol from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using LocalBracketsPlacingStrategy.Misc;
using LocalBracketsPlacingStrategy.Models;

namespace LocalBracketsPlacingStrategy
{
    internal class LocalBracketsContext : ICustomizable
    {
        /// <summary>
        /// Number of tier sub-settings created in the constructor; with 3, the ids are "tier0",
        /// "tier1", "tier2" and the display names are "Tier 1" to "Tier 3".
        /// </summary>
        internal const int TIERS_COUNT = 3;

        public IList<SettingItem> Settings
        {
            get
            {
                // A new list, new select items and new relations are built on every read, so
                // relations from one read are never shared with items from another read.
                var settings = new List<SettingItem>();

                var simpleModeItem = new SelectItem(loc._("Simple SL/TP"), 0);
                var advancedModeItem = new SelectItem(loc._("Multiple brackets"), 1);

                var absoluteItem = new SelectItem(loc._("Offset"), 0);
                var percentageItem = new SelectItem(loc._("Percentage"), 1);
                var fixedItem = new SelectItem(loc._("Absolute"), 2);

                // The visibility relations show an item only while the "mode" selector holds the
                // given item; the enability relation enables an item only while "measurement" is
                // on the Offset item.
                var simpleModeRelation = new SettingItemRelationVisibility("mode", new[] { simpleModeItem });
                var advancedModeRelation = new SettingItemRelationVisibility("mode", new[] { advancedModeItem });
                var offsetMeasurementRelation = new SettingItemRelationEnability("measurement", new[] { absoluteItem });
                var valueFormattingRelation = new SettingItemValueFormattingRelation(
                    "measurement", new[] { absoluteItem, percentageItem, fixedItem });

                // Edits the sub-settings' items in place before adding them: Enabled items appear
                // only in simple mode, Value items also format by measurement, and IsTrailing
                // items are enabled only for Offset measurement.
                void AddSimpleBracketSettings(ICustomizable customizable, int separatorSortIndex, string separatorKey)
                {
                    var simpleBracketSettings = customizable.Settings;
                    foreach (var setting in simpleBracketSettings)
                    {
                        // Names are matched by substring, so any item whose name contains
                        // "Enabled" gets the relation.
                        if (setting.Name.Contains("Enabled"))
                        {
                            setting.Relation = simpleModeRelation;
                        }

                        if (setting.Name.Contains("Value"))
                        {
                            // The extra relation is added only when the item already carries a
                            // multiple relation; otherwise the item's relation is left unchanged.
                            if (setting.Relation is SettingItemMultipleRelation multipleRelation)
                            {
                                multipleRelation.AddRelation(valueFormattingRelation);
                            }
                        }

                        if (setting.Name.Contains("IsTrailing"))
                        {
                            if (setting.Relation is SettingItemMultipleRelation multipleRelation)
                            {
                                multipleRelation.AddRelation(offsetMeasurementRelation);
                            }
                        }

                        // The separator key is the only link the setter uses to route this item
                        // back to its sub-settings object.
                        setting.SeparatorGroup = new SettingItemSeparatorGroup(string.Empty, separatorSortIndex) { Key = separatorKey };
                    }

                    settings.AddRange(simpleBracketSettings);
                }

                // Same as the simple variant, except Enabled items depend on advanced mode and no
                // trailing relation is added.
                void AddAdvancedBracketsTierSettings(ICustomizable customizable, int separatorSortIndex, string separatorKey)
                {
                    var tierSetting = customizable.Settings;
                    foreach (var setting in tierSetting)
                    {
                        if (setting.Name.Contains("Enabled"))
                        {
                            setting.Relation = advancedModeRelation;
                        }

                        if (setting.Name.Contains("Value"))
                        {
                            if (setting.Relation is SettingItemMultipleRelation multipleRelation)
                            {
                                multipleRelation.AddRelation(valueFormattingRelation);
                            }
                        }

                        setting.SeparatorGroup = new SettingItemSeparatorGroup(string.Empty, separatorSortIndex) { Key = separatorKey };
                    }

                    settings.AddRange(tierSetting);
                }

                settings.Add(new SettingItemSelectorLocalized("measurement", (int)this.Measurement,
                    new List<SelectItem> { absoluteItem, percentageItem, fixedItem })
                    {
                        Text = loc._("Order price specification")
                    });

                settings.Add(new SettingItemSelectorLocalized("usedOrderType", (int)this.BracketsBehavior,
                    new List<SelectItem>
                    {
                        new SelectItem(loc._("Stop"), (int)OrderTypeBehavior.Stop), new SelectItem(loc._("Limit"), (int)OrderTypeBehavior.Limit)
                    })
                    {
                        Text = loc._("Type of closing orders")
                    });

                settings.Add(new SettingItemSelectorLocalized("mode", (int)this.Mode, 
                    new List<SelectItem> { simpleModeItem, advancedModeItem })
                    { 
                        Text = loc._("Orders placement mode")
                    });

                // Shown only in simple mode, because it carries the simple-mode visibility
                // relation.
                settings.Add(new SettingItemSelectorLocalized("closeQuantity", (int)CloseQuantityMode,
                    new List<SelectItem>
                    {
                        new SelectItem(loc._("Initial"), (int) LocalBracketsCloseQuantity.Initial),
                        new SelectItem(loc._("Whole position"), (int) LocalBracketsCloseQuantity.WholePosition)
                    })
                {
                    Text = loc._("Closing quantity"),
                    Relation = simpleModeRelation
                });

                // Sort indexes run in order: stop-loss gets 1, take-profit gets 2, and the three
                // tiers get 3, 4 and 5.
                var groupKey = 1;
                AddSimpleBracketSettings(StopLossSettings, groupKey++, "stopLoss");
                AddSimpleBracketSettings(TakeProfitSettings, groupKey++, "takeProfit");
                for (int i = 0; i < TiersSettings.Length; i++)
                {
                    AddAdvancedBracketsTierSettings(TiersSettings[i], groupKey++, GetTierId(i));
                }

                return settings;
            }

            set
            {
                // The current value is passed as the fallback, so a missing selector item leaves
                // the property unchanged.
                Measurement = value.GetValueOrDefault(Measurement, "measurement");
                Mode = value.GetValueOrDefault(Mode, "mode");
                BracketsBehavior = value.GetValueOrDefault(BracketsBehavior, "usedOrderType");
                CloseQuantityMode = value.GetValueOrDefault(CloseQuantityMode, "closeQuantity");

                // The incoming list also holds the base strategy's items; the key filter drops
                // them, and the null-conditional skips items without a separator group.
                StopLossSettings.Settings = value.Where(i => i.SeparatorGroup?.Key == "stopLoss").ToList();
                TakeProfitSettings.Settings = value.Where(i => i.SeparatorGroup?.Key == "takeProfit").ToList();

                for (int i = 0; i < TiersSettings.Length; i++)
                {
                    // Each tier receives only items whose key matches its own id, for example
                    // "tier1" for index 1.
                    TiersSettings[i].Settings = value.Where(s => s.SeparatorGroup != null && s.SeparatorGroup.Key == GetTierId(i)).ToList();
                }
            }
        }

        public LocalBracketsMeasurement Measurement { get; set; }
        public LocalBracketsMode Mode { get; set; }
        public LocalBracketsCloseQuantity CloseQuantityMode { get; set; }
        public OrderTypeBehavior BracketsBehavior { get; set; }

        public SimpleLocalBracketSettings StopLossSettings { get; }
        public SimpleLocalBracketSettings TakeProfitSettings { get; }
        public LocalBracketsTierSettings[] TiersSettings { get; }
        public ILocalBracketsStrategyLogger Logger { get; }
        public PlaceOrderRequestParameters InitialParameters { get; set; }

        /// <summary>
        /// Defaults: offset measurement, simple mode, close the whole position, stop-type closing
        /// orders.
        /// </summary>
        public LocalBracketsContext(ILocalBracketsStrategyLogger logger)
        {
            Measurement = LocalBracketsMeasurement.Offset;
            Mode = LocalBracketsMode.Simple;
            CloseQuantityMode = LocalBracketsCloseQuantity.WholePosition;
            BracketsBehavior = OrderTypeBehavior.Stop;

            StopLossSettings = new SimpleLocalBracketSettings(CloseOrderType.StopLoss);
            TakeProfitSettings = new SimpleLocalBracketSettings(CloseOrderType.TakeProfit);

            TiersSettings = new LocalBracketsTierSettings[TIERS_COUNT];
            for (int i = 0; i < TiersSettings.Length; i++)
            {
                TiersSettings[i] = new LocalBracketsTierSettings(GetTierId(i), $"Tier {i + 1}");
            }

            Logger = logger;
        }

        /// <summary>
        /// In simple mode, stop-loss comes before take-profit and only stop-loss is followed by ";
        /// ". In advanced mode, every enabled tier is followed by "; ". If nothing is enabled, the
        /// result is an empty string.
        /// </summary>
        public string FormatSettings()
        {
            var stringBuilder = new System.Text.StringBuilder();

            if (Mode == LocalBracketsMode.Simple)
            {
                if (StopLossSettings.Enabled)
                {
                    stringBuilder.Append($"{FormatSettings("SL", StopLossSettings)}; ");
                }

                if (TakeProfitSettings.Enabled)
                {
                    stringBuilder.Append(FormatSettings("TP", TakeProfitSettings));
                }
            }
            else
            {
                foreach (var settings in TiersSettings)
                {
                    if (settings.Enabled)
                    {
                        stringBuilder.Append($"{FormatSettings(settings)}; ");
                    }
                }
            }

            return stringBuilder.ToString();
        }

        private static string GetTierId(int index) => $"tier{index}";

        /// <summary>
        /// A non-trailing stop-loss gives "SL - &lt;value&gt;", and a trailing one gives "SL
        /// trailing- &lt;value&gt;". The value is formatted with the current measurement and the
        /// symbol of InitialParameters.
        /// </summary>
        private string FormatSettings(string prefix, SimpleLocalBracketSettings settings)
        {
            return $"{prefix} {(settings.IsTrailing ? "trailing" : string.Empty)}- " +
                $"{LocalBracket.FormatValue(settings.Value, this.Measurement, InitialParameters.Symbol)}";
        }

        /// <summary>
        /// Renders the tier name followed by its stop-loss and take-profit values, both formatted
        /// with the same measurement and symbol.
        /// </summary>
        private string FormatSettings(LocalBracketsTierSettings settings)
        {
            return $"{settings.Name} " +
                $"SL = {LocalBracket.FormatValue(settings.StopLossValue, this.Measurement, InitialParameters.Symbol)}; " +
                $"TP = {LocalBracket.FormatValue(settings.TakeProfitValue, this.Measurement, InitialParameters.Symbol)}";
        }
    }
}
