/*
 * Produces setting items that the QUAREVIA stop and stop-limit order types append to the
 * platform's base settings. Trail and iceberg items carry a visibility relation to the Algorithmic
 * selector, so each shows only while its algorithm is chosen there; the comment item has no
 * relation. Callers add the selector themselves and pass the list it was built from, because each
 * relation is keyed on an entry taken from that list.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace QUAREVIAVendor
{
    /// <summary>
    /// Builds the QUAREVIA-specific settings shared by the stop and stop-limit order types. Other
    /// settings point at the "Algorithmic" selector by name, so these constants must match the name
    /// it is added under.
    /// </summary>
    static class OrderSettingForAllQUAREVIAOrderTypes
    {
        internal const string SETTING_NAME_ALGORITHMIC = "Algorithmic";
        /// <summary>
        /// These names serve twice: as the setting key and as the localization key handed to loc._
        /// for the label.
        /// </summary>
        internal const string SETTING_NAME_TRAILING_PEG = "Trailing peg";
        internal const string SETTING_NAME_VISIBLE_QTY = "Visible qty";
        internal const string SETTING_NAME__MIN_VISIBLE_QTY = "Minimal visible qty";
        internal const string SETTING_NAME_ACTIVATION_TIME_ENABLE = "Activation time enable";
        internal const string SETTING_NAME_ACTIVATION_TIME = "Activation time";
        internal const string SETTING_NAME_SUSPENSION_TIME_ENABLE = "Suspension time enable";
        internal const string SETTING_NAME_SUSPENSION_TIME = "Suspension time";

        internal static IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters)
        {
            // The comment is prefilled only for a new order; for any other request type it starts
            // empty. SortIndex 24 puts it after the QUAREVIA items, which use 10 to 15.
            var list = new List<SettingItem>
            {
                new SettingItemString(nameof(OrderRequestParameters.Comment), parameters.Type == RequestType.NewOrder ? parameters.Comment : string.Empty)
                {
                    SortIndex = 24
                }
            };

            return list;
        }

        internal static IList<SettingItem> GetTrailSettings(OrderRequestParameters parameters, List<SelectItem> algoSelectItems)
        {
            // The peg selector offers Bid, Ask and Last with values 1, 2 and 3; the first entry,
            // Bid, is its default.
            var trailOnValues = new List<SelectItem>
            {
                new SelectItem(loc._("Bid"), 1),
                new SelectItem(loc._("Ask"), 2),
                new SelectItem(loc._("Last"), 3),
            };

            // TrailOffset defaults to 50 and accepts whole numbers from 1 upward. First throws
            // InvalidOperationException when the list holds no Trailing entry, so the caller's
            // algorithm list must include TRAIL.
            var items = new List<SettingItem>
            {
                new SettingItemInteger("TrailOffset", 50)
                {
                    Text = loc._("Trailing offset"),
                    SortIndex = 14,
                    Minimum = 1,
                    Maximum = int.MaxValue,
                    Increment = 1,
                    Relation = new SettingItemRelationVisibility(SETTING_NAME_ALGORITHMIC, algoSelectItems.First(m => (AlgorithmOrderType)m.Value == AlgorithmOrderType.Trailing))
                }
            };

            // Only stop behavior gets the peg selector; a stop-limit request receives the offset
            // alone. SortIndex 13 places the peg just above the offset at 14.
            if (parameters.OrderType.Behavior == OrderTypeBehavior.Stop)
            {
                items.Add(new SettingItemSelectorLocalized(SETTING_NAME_TRAILING_PEG, trailOnValues.FirstOrDefault(), trailOnValues)
                {
                    Text = loc._(SETTING_NAME_TRAILING_PEG),
                    SortIndex = 13,
                    Relation = new SettingItemRelationVisibility(SETTING_NAME_ALGORITHMIC, algoSelectItems.First(m => (AlgorithmOrderType)m.Value == AlgorithmOrderType.Trailing))
                });
            }

            return items;
        }

        internal static IList<SettingItem> GetIcebergSettings(OrderRequestParameters parameters, List<SelectItem> algoSelectItems)
        {
            // Both quantities default to the order quantity and are whole numbers of at least 1.
            // Visible qty shares SortIndex 14 with the trailing offset, but the two never show
            // together, since one needs Trailing and the other Iceberg selected. First throws if
            // the list lacks an Iceberg entry.
            var items = new List<SettingItem>
            {
                new SettingItemDouble(SETTING_NAME_VISIBLE_QTY, parameters.Quantity)
                {
                    Text = loc._(SETTING_NAME_VISIBLE_QTY),
                    SortIndex = 14,
                    Minimum = 1,
                    Maximum = int.MaxValue,
                    Increment = 1,
                    DecimalPlaces = 0,
                    Relation = new SettingItemRelationVisibility(SETTING_NAME_ALGORITHMIC, algoSelectItems.First(m => (AlgorithmOrderType)m.Value == AlgorithmOrderType.Iceberg))
                },
                new SettingItemDouble(SETTING_NAME__MIN_VISIBLE_QTY, parameters.Quantity)
                {
                    Text = loc._(SETTING_NAME__MIN_VISIBLE_QTY),
                    SortIndex = 15,
                    Minimum = 1,
                    Maximum = int.MaxValue,
                    Increment = 1,
                    DecimalPlaces = 0,
                    Relation = new SettingItemRelationVisibility(SETTING_NAME_ALGORITHMIC, algoSelectItems.First(m => (AlgorithmOrderType)m.Value == AlgorithmOrderType.Iceberg))
                }
            };

            return items;
        }
    }
}
