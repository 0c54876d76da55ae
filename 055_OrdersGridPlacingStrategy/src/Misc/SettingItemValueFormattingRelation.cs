/*
 * Adjusts a numeric setting's bounds, increment, decimal places and unit label whenever a
 * price-measurement selector changes, so one field can edit either whole ticks or hundredths of a
 * percent. The constructor binds the relation to the selector's name and option list, and installs
 * FormattingAction as the delegate the settings framework calls. The selected item's integer value
 * is cast to PriceStepMeasurement to pick the format.
 */
using OrdersGridPlacingStrategy.Models;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace OrdersGridPlacingStrategy.Misc
{
    public class SettingItemValueFormattingRelation : SettingItemRelation
    {
        public SettingItemValueFormattingRelation(string parentName, params SelectItem[] options)
            :base(new Dictionary<string, IEnumerable<object>> { { parentName, options } })
        {
            this.RelationDelegate = new SettingItemRelationDelegate(FormattingAction);
        }

        /// <summary>
        /// Returns false and changes nothing when the changed value is not a SelectItem holding an
        /// int, when the dependent item is not a double setting, or when the measurement is neither
        /// Ticks nor Percentage.
        /// </summary>
        private bool FormattingAction(SettingItemRelationParameters relationParameters)
        {
            if (relationParameters.ChangedItem.Value is not SelectItem { Value: int selectedValue } || 
                relationParameters.DependentItem is not SettingItemDouble doubleSettingItem)
                return false;

            var priceMeasurement = (PriceStepMeasurement)selectedValue;

            var suffix =
                priceMeasurement switch
                {
                    PriceStepMeasurement.Ticks => loc._("ticks"),
                    PriceStepMeasurement.Percentage => "%",
                    _ => null
                };

            switch (priceMeasurement)
            {
                case PriceStepMeasurement.Ticks:
                    doubleSettingItem.Minimum = 1;
                    doubleSettingItem.Maximum = int.MaxValue;
                    doubleSettingItem.Increment = 1;
                    doubleSettingItem.DecimalPlaces = 0;
                    // The value is reset to 1.0 only when the unit label actually changes and
                    // settings are not being populated. Reloading saved settings therefore keeps
                    // the stored number, while a user who switches units gets a value that fits
                    // the new range.
                    if (doubleSettingItem.Dimension != suffix)
                    {
                        doubleSettingItem.Dimension = loc._("ticks");
                        if (!relationParameters.IsPopulating)
                            doubleSettingItem.Value = 1.0;
                    }
                    break;
                case PriceStepMeasurement.Percentage:
                    // Percent values move in 0.01 steps and show two decimals, so 0.25 means a
                    // quarter of a percent.
                    doubleSettingItem.Minimum = 0.01;
                    doubleSettingItem.Maximum = int.MaxValue;
                    doubleSettingItem.Increment = 0.01;
                    doubleSettingItem.DecimalPlaces = 2;
                    if (doubleSettingItem.Dimension != suffix)
                    {
                        doubleSettingItem.Dimension = "%";
                        if (!relationParameters.IsPopulating)
                            doubleSettingItem.Value = 1.0;
                    }
                    break;
                default:
                    return false;
            }

            return true;
        }
    }
}
