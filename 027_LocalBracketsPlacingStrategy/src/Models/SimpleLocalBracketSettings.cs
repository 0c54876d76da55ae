/*
 * Holds one bracket's enabled flag, distance value and trailing flag for either a stop loss or a
 * take profit, and exposes them through ICustomizable. The Settings getter builds three items
 * whose names are prefixed by the bracket type, and Value and IsTrailing are visible only while
 * Enabled is on. The setter reads the values back under the same names, passing the current values
 * as defaults.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace LocalBracketsPlacingStrategy.Models;

class SimpleLocalBracketSettings : ICustomizable
{
    /// <summary>
    /// Prefixes with "stopLoss" or "takeProfit", e.g. Value becomes "stopLossValue", so both
    /// brackets can share one settings list without name clashes.
    /// </summary>
    private string CombineName(string settingName)
    {
        return (Type == CloseOrderType.StopLoss ? "stopLoss" : "takeProfit") + settingName;
    }

    public IList<SettingItem> Settings
    {
        get
        {
            var settings = new List<SettingItem>
            {
                new SettingItemBooleanSwitcher(name: CombineName(nameof(Enabled)),
                                               @checked: Enabled)
                {
                    Text = loc._(Type == CloseOrderType.StopLoss ? "Stop loss" : "Take profit")
                },
                new SettingItemDouble(name: CombineName(nameof(Value)),
                                      value: Value)
                {
                    Text = loc._(nameof(Value)),
                    Relation = new SettingItemMultipleRelation(
                        new SettingItemRelationVisibility(parentName: CombineName(nameof(Enabled)), value: true))
                },
                new SettingItemBoolean(name: CombineName(nameof(IsTrailing)),
                                       @checked: IsTrailing)
                {
                    Text = loc._("Is trailing"),
                    Relation = new SettingItemMultipleRelation(
                        new SettingItemRelationVisibility(parentName: CombineName(nameof(Enabled)), value: true))
                },
            };

            return settings;
        }
        set
        {
            Enabled = value.GetValueOrDefault(Enabled, CombineName(nameof(Enabled)));
            Value = value.GetValueOrDefault(Value, CombineName(nameof(Value)));
            // Unlike the other two items, this one is read through the visibility-aware helper; it
            // is hidden whenever Enabled is off.
            IsTrailing = value.GetVisibleValueOrDefault(IsTrailing, CombineName(nameof(IsTrailing)));
        }
    }

    public bool Enabled { get; set; }

    public double Value { get; set; }

    /// <summary>
    /// Changed only by the Settings setter.
    /// </summary>
    public bool IsTrailing { get; private set; }

    public CloseOrderType Type { get; }

    public SimpleLocalBracketSettings(CloseOrderType type)
    {
        Type = type;
    }
}
