/*
 * Builds the settings editor for painters that colour market-depth levels in steps, and reads
 * those settings back. Each buy and sell step holds a background colour, a font colour and a value
 * whose name and type the subclass declares. GetSettings emits a coloring-mode selector plus one
 * group per side, and SetSettings reads the same keys back into BuyLevels and SellLevels in place.
 * The subclass must fill both lists before any of these methods run, and OnThemeChanged reads the
 * first five entries of each list.
 */
using System;
using System.Collections.Generic;
using MarketDepth.Painters.Models;
using Platform.Renderers.LadderView.Model;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using 난;

namespace MarketDepth.Painters;

internal abstract class MDPainterStepTemplate: 난냓, IThemeChanged
{
    /// <summary>
    /// Used both in the setting keys and as the localised label for each step's value, so changing
    /// it orphans saved settings.
    /// </summary>
    protected abstract string ValueName { get; }
    /// <summary>
    /// Only typeof(double) and typeof(int) produce a value item; any other type leaves each step
    /// with only its colour pair.
    /// </summary>
    protected abstract Type ValueType { get; }

    /// <summary>
    /// Assigned by the subclass. Each entry's ValueInfo must box exactly ValueType, because the
    /// unboxing casts below fail on any other boxed type, for example an int when a double is
    /// expected.
    /// </summary>
    protected List<BuySellPaint> BuyLevels;
    protected List<BuySellPaint> SellLevels;
    /// <summary>
    /// Stored as an int inside a SelectItem in settings and cast back on load.
    /// </summary>
    protected PriceLevelMDColoringModeRepeatType LevelTypeOfColoring;

    /// <summary>
    /// Lower bound for double step values, so zero and negatives are excluded while small positive
    /// values stay allowed.
    /// </summary>
    private double MinDoubleValue = 0.000000001;
    public MDPainterStepTemplate()
    {
        this.LevelTypeOfColoring = PriceLevelMDColoringModeRepeatType.ExtendedLastTier;
    }

    /// <summary>
    /// Items are rebuilt from the current state on each call. Editing them does not change this
    /// painter until SetSettings is called with them.
    /// </summary>
    public IList<SettingItem> GetSettings(SettingItemRelation relation)
    {
        var result = new List<SettingItem>();

        // The sort index keeps increasing across both sides, so every sell item sorts after every
        // buy item. Example: the selector takes 100, and five buy levels with double values take
        // 110 to 200, so the sell side starts at 210.
        int sortIndex = 100;

        var repeatModes = new List<SelectItem>()
        {
            new (PriceLevelMDColoringModeRepeatType.Repeted.GetDescription(), (int)PriceLevelMDColoringModeRepeatType.Repeted),
            new (PriceLevelMDColoringModeRepeatType.ExtendedLastTier.GetDescription(), (int)PriceLevelMDColoringModeRepeatType.ExtendedLastTier),
        };

        result.Add(new SettingItemSelectorLocalized(nameof(LevelTypeOfColoring), new SelectItem(LevelTypeOfColoring.GetDescription(), (int)LevelTypeOfColoring), repeatModes)
        {
            Text = loc._("Level type of coloring"),
            SortIndex = sortIndex,
            Relation = relation
        });

        var buySeparator = new SettingItemSeparatorGroup("Buy level settings");
        // The group key joins ValueName with the inherited pairColor member. SetSettings looks up
        // the same string, so the two methods must build it identically.
        var buyGroup = new SettingItemGroup($"{ValueName}{pairColor}", new List<SettingItem>());

        for (int i = 0; i < BuyLevels.Count; i++)
        {
            int levelNumber = i + 1;

            // The same per-level keys are reused in the sell group. They are told apart only by
            // the group they sit in, which is why SetSettings reads each group through its own
            // holder.
            var buyPairColor = new SettingItemPairColor($"{MDPainter_pairColor_ValueString}{levelNumber}", new PairColor(BuyLevels[i].BackGroundColor, BuyLevels[i].FontColor, loc._("First"), loc._("Second")), 0)
            {
                Text = $"{loc._("Level")} {levelNumber}",
                SortIndex = sortIndex += 10,
                Relation = relation,
                SeparatorGroup = buySeparator
            };

            SettingItem buyValueItem = null;

            var textValueName = $"{loc._("Level")} {levelNumber}: {loc._(ValueName)}";

            // The value item takes the next sort index after the colour pair, although it is added
            // to the group before the pair.
            if (ValueType == typeof(double))
            {
                var value = new SettingItemDouble($"Level{levelNumber}{ValueName}", (double)BuyLevels[i].ValueInfo, 0)
                {
                    Text = textValueName,
                    SortIndex = sortIndex += 10,
                    Relation = relation,
                    Minimum = MinDoubleValue,
                    SeparatorGroup = buySeparator
                };

                buyValueItem = value;
            }
            else if (ValueType == typeof(int))
            {
                // The int cast needs ValueInfo to box an int; steps must hold at least 1.
                var value = new SettingItemInteger($"Level{levelNumber}{ValueName}", (int)BuyLevels[i].ValueInfo, 0)
                {
                    Text = textValueName,
                    SortIndex = sortIndex += 10,
                    Relation = relation,
                    Minimum = 1,
                    SeparatorGroup = buySeparator
                };

                buyValueItem = value;
            }

            // Stays null when ValueType is neither double nor int, and then the step contributes
            // only its colour pair.
            if(buyValueItem != null)
            {
                buyGroup.AddItem(buyValueItem);
            }

            buyGroup.AddItem(buyPairColor);
        }

        result.Add(buyGroup);

        var sellSeparator = new SettingItemSeparatorGroup("Sell level settings");
        // Sell counterpart of the buy group key, built from the inherited sellPairColor member;
        // SetSettings must use the same string.
        var sellGroup = new SettingItemGroup($"{ValueName}{sellPairColor}", new List<SettingItem>());

        for (int i = 0; i < SellLevels.Count; i++)
        {
            int levelNumber = i + 1;

            var sellPairColor = new SettingItemPairColor($"{MDPainter_pairColor_ValueString}{levelNumber}", new PairColor(SellLevels[i].BackGroundColor, SellLevels[i].FontColor, loc._("First"), loc._("Second")), 0)
            {
                Text = $"{loc._("Level")} {levelNumber}",
                SortIndex = sortIndex += 10,
                Relation = relation,
                SeparatorGroup = sellSeparator
            };

            SettingItem sellValueItem = null;

            var textValueName = $"{loc._("Level")} {levelNumber}: {loc._(ValueName)}";

            if (ValueType == typeof(double))
            {
                var value = new SettingItemDouble($"Level{levelNumber}{ValueName}", (double)SellLevels[i].ValueInfo, 0)
                {
                    Text = textValueName,
                    SortIndex = sortIndex += 10,
                    Relation = relation,
                    Minimum = MinDoubleValue,
                    SeparatorGroup = sellSeparator
                };

                sellValueItem = value;
            }
            else if (ValueType == typeof(int))
            {
                var value = new SettingItemInteger($"Level{levelNumber}{ValueName}", (int)SellLevels[i].ValueInfo, 0)
                {
                    Text = textValueName,
                    SortIndex = sortIndex += 10,
                    Relation = relation,
                    Minimum = 1,
                    SeparatorGroup = sellSeparator
                };

                sellValueItem = value;
            }

            if (sellValueItem != null)
            {
                sellGroup.AddItem(sellValueItem);
            }
            
            sellGroup.AddItem(sellPairColor);
        }

        result.Add(sellGroup);

        return result;
    }

    /// <summary>
    /// Levels are updated in place and only up to the current list lengths. Saved entries for
    /// higher level numbers are ignored, and any key that is missing leaves the existing colour or
    /// value untouched.
    /// </summary>
    public virtual void SetSettings(SettingsHolder settings)
    {
        SettingItem item;

        if (settings.TryGetValue(nameof(LevelTypeOfColoring), out item))
        {
            // The selector value is unboxed as an int and then converted to the mode enum, so the
            // item must carry a boxed int.
            LevelTypeOfColoring = (PriceLevelMDColoringModeRepeatType)(int)((SelectItem)item.Value).Value;
        }

        if (settings.TryGetValue($"{ValueName}{pairColor}", out item))
        {
            // A non-group item under this key is skipped rather than cast, so the buy levels keep
            // their current values.
            var itemGroup = item as SettingItemGroup;

            if(itemGroup != null)
            {
                // A separate holder scopes the lookups to the buy group's items, because the sell
                // group uses identical per-level keys.
                var groupHolder = new SettingsHolder(itemGroup.Value as IList<SettingItem>);

                for (int i = 0; i < BuyLevels.Count; i++)
                {
                    var levelNumber = i + 1;

                    if (groupHolder.TryGetValue($"{MDPainter_pairColor_ValueString}{levelNumber}", out item))
                    {
                        var pairColor = (PairColor)item.Value;

                        BuyLevels[i].BackGroundColor = pairColor.Color1;
                        BuyLevels[i].FontColor = pairColor.Color2;
                    }

                    // The value is converted by ValueType, so the stored item must match it: a
                    // double for double steps, an int for int steps.
                    if (groupHolder.TryGetValue($"Level{levelNumber}{ValueName}", out item))
                    {
                        if (ValueType == typeof(double))
                        {
                            BuyLevels[i].ValueInfo = (double)item.Value;
                        }
                        else if (ValueType == typeof(int))
                        {
                            BuyLevels[i].ValueInfo = (int)item.Value;
                        }
                    }
                }
            }
        }

        // Same steps as the buy block, applied to SellLevels from the sell group.
        if (settings.TryGetValue($"{ValueName}{sellPairColor}", out item))
        {
            var itemGroup = item as SettingItemGroup;

            if(itemGroup != null)
            {
                var groupHolder = new SettingsHolder(itemGroup.Value as IList<SettingItem>);

                for (int i = 0; i < SellLevels.Count; i++)
                {
                    var levelNumber = i + 1;

                    if (groupHolder.TryGetValue($"{MDPainter_pairColor_ValueString}{levelNumber}", out item))
                    {
                        var pairColor = (PairColor)item.Value;

                        SellLevels[i].BackGroundColor = pairColor.Color1;
                        SellLevels[i].FontColor = pairColor.Color2;
                    }

                    if (groupHolder.TryGetValue($"Level{levelNumber}{ValueName}", out item))
                    {
                        if (ValueType == typeof(double))
                        {
                            SellLevels[i].ValueInfo = (double)item.Value;
                        }
                        else if (ValueType == typeof(int))
                        {
                            SellLevels[i].ValueInfo = (int)item.Value;
                        }
                    }
                }
            }
        }
    }

    /// <summary>
    /// Requires at least five levels on each side, or the indexing throws. Font alpha falls 255,
    /// 200, 150, 100, 50 from level 1 to 5 over the theme's accent colour, and every background
    /// becomes the primary text colour, replacing user-set colours.
    /// </summary>
    public void OnThemeChanged()
    {
        BuyLevels[0].FontColor = System.Drawing.Color.FromArgb(255, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        BuyLevels[0].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyLevels[1].FontColor = System.Drawing.Color.FromArgb(200, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        BuyLevels[1].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyLevels[2].FontColor = System.Drawing.Color.FromArgb(150, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        BuyLevels[2].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyLevels[3].FontColor = System.Drawing.Color.FromArgb(100, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        BuyLevels[3].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        BuyLevels[4].FontColor = System.Drawing.Color.FromArgb(50, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        BuyLevels[4].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        SellLevels[0].FontColor = System.Drawing.Color.FromArgb(255, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        SellLevels[0].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        SellLevels[1].FontColor = System.Drawing.Color.FromArgb(200, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        SellLevels[1].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        SellLevels[2].FontColor = System.Drawing.Color.FromArgb(150, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        SellLevels[2].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        SellLevels[3].FontColor = System.Drawing.Color.FromArgb(100, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        SellLevels[3].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        SellLevels[4].FontColor = System.Drawing.Color.FromArgb(50, TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.AccentColor);
        SellLevels[4].BackGroundColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
    }
}
