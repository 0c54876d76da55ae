/*
 * Holds the user-editable options of one bracket tier and exposes them through the platform's
 * ICustomizable settings list. Every item name is prefixed with the key given to the constructor,
 * so several tiers can share one settings list without clashing. The getter builds a new list from
 * the current values on each call, and the setter reads values back by the same names.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;


namespace LocalBracketsPlacingStrategy.Models
{
    internal class LocalBracketsTierSettings : ICustomizable
    {
        private readonly string key;

        public IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>();

                // The switcher is labelled with the tier name, and the three items below are shown
                // only while it is on.
                list.Add(new SettingItemBooleanSwitcher(CombineName(nameof(Enabled)), Enabled)
                {
                    Text = loc._(Name)
                });

                list.Add(new SettingItemDouble(CombineName(nameof(StopLossValue)), StopLossValue)
                {
                    Text = loc._("Stop loss"),
                    Relation = new SettingItemMultipleRelation(new SettingItemRelationVisibility(CombineName(nameof(Enabled)), true))
                });

                list.Add(new SettingItemDouble(CombineName(nameof(TakeProfitValue)), TakeProfitValue)
                {
                    Text = loc._("Take profit"),
                    Relation = new SettingItemMultipleRelation(new SettingItemRelationVisibility(CombineName(nameof(Enabled)), true))
                });

                // Stored under "Quantity" rather than the property name, so the setter must read
                // the same name. The value is a percent from 0.01 to 100 in steps of 0.01.
                list.Add(new SettingItemDouble(CombineName("Quantity"), QuantityPercent)
                {
                    Text = loc._("Quantity"),
                    Minimum = 0.01,
                    Increment = 0.01,
                    Maximum = 100,
                    DecimalPlaces = 2,
                    Dimension = "%",
                    Relation = new SettingItemMultipleRelation(new SettingItemRelationVisibility(CombineName(nameof(Enabled)), true))
                });

                return list;
            }
            set
            {
                // Items missing from the incoming list leave the current value unchanged.
                Enabled = value.GetValueOrDefault(Enabled, CombineName(nameof(Enabled)));
                StopLossValue = value.GetValueOrDefault(StopLossValue, CombineName(nameof(StopLossValue)));
                TakeProfitValue = value.GetValueOrDefault(TakeProfitValue, CombineName(nameof(TakeProfitValue)));
                QuantityPercent = value.GetValueOrDefault(QuantityPercent, CombineName("Quantity"));
            }
        }


        public string Name { get; }

        public bool Enabled { get; private set; }
        
        public double StopLossValue { get; private set; }
        
        public double TakeProfitValue { get; private set; }
        
        public double QuantityPercent { get; private set; }


        public LocalBracketsTierSettings(string key, string name)
        {
            this.key = key;
            Name = name;
        }


        /// <summary>
        /// Example: key "tier1" with nameof(Enabled) gives "tier1Enabled".
        /// </summary>
        private string CombineName(string settingName) => key + settingName;
    }
}
