/*
 * Keeps a double setting's range, step, decimal places and unit label in line with a measurement
 * chosen in a parent select setting. The constructor ties the relation to the parent name and its
 * options and installs FormattingAction as the delegate. When the parent changes, the delegate
 * casts the selected int to LocalBracketsMeasurement and reshapes the dependent SettingItemDouble.
 * It resets that setting's value to 1 only when the unit label changes outside of populating.
 */
using System.Collections.Generic;
using LocalBracketsPlacingStrategy.Models;
using TradingPlatform.BusinessLayer;

namespace LocalBracketsPlacingStrategy.Misc;

public class SettingItemValueFormattingRelation : SettingItemRelation
{
    public SettingItemValueFormattingRelation(string parentName, params SelectItem[] options)
        : base(new Dictionary<string, IEnumerable<object>>
        {
            [parentName] = options
        })
    {
        RelationDelegate = FormattingAction;
    }

    private bool FormattingAction(SettingItemRelationParameters relationParameters)
    {
        // Returns false and leaves the dependent untouched unless the changed value is a
        // SelectItem holding an int and the dependent is a SettingItemDouble.
        if (relationParameters.ChangedItem.Value is not SelectItem { Value: int localBracketsMeasurementInt } ||
            relationParameters.DependentItem is not SettingItemDouble targetSetting)
            return false;

        var localBracketsMeasurement = (LocalBracketsMeasurement)localBracketsMeasurementInt;
        // Unit label expected for the chosen measurement; an undefined enum value gives null and
        // then falls to the default case, which returns false.
        var dimension = localBracketsMeasurement switch
        {
            LocalBracketsMeasurement.Offset => loc._("ticks"),
            LocalBracketsMeasurement.Percentage => "%",
            LocalBracketsMeasurement.Absolute => string.Empty,
            _ => (string)null,
        };

        switch (localBracketsMeasurement)
        {
            case LocalBracketsMeasurement.Offset:
                targetSetting.Minimum = 1d;
                targetSetting.Maximum = int.MaxValue;
                targetSetting.Increment = 1d;
                targetSetting.DecimalPlaces = 0;

                // Limits are reapplied every time, but a matching label means this measurement is
                // already shown, so the current value is kept.
                if (targetSetting.Dimension == dimension)
                    return true;

                targetSetting.Dimension = loc._("ticks");

                // While settings are being populated the stored value survives; only a real switch
                // resets it, e.g. going from Percentage at 2.50 % to Offset yields 1 tick.
                if (relationParameters.IsPopulating) 
                    return true;

                targetSetting.Value = 1d;
                break;
            case LocalBracketsMeasurement.Percentage:
                targetSetting.Minimum = 0.01;
                targetSetting.Maximum = int.MaxValue;
                targetSetting.Increment = 0.01;
                targetSetting.DecimalPlaces = 2;

                if (targetSetting.Dimension == dimension)
                    return true;

                targetSetting.Dimension = "%";

                if (relationParameters.IsPopulating) 
                    return true;

                targetSetting.Value = 1d;
                break;
            case LocalBracketsMeasurement.Absolute:
                targetSetting.Minimum = 0.00001;
                targetSetting.Maximum = int.MaxValue;
                targetSetting.Increment = 0.00001;
                targetSetting.DecimalPlaces = 5;

                if (targetSetting.Dimension == dimension)
                    return true;

                targetSetting.Dimension = string.Empty;

                if (relationParameters.IsPopulating) 
                    return true;

                targetSetting.Value = 1d;
                break;
            default: return false;
        }

        return true;
    }
}
