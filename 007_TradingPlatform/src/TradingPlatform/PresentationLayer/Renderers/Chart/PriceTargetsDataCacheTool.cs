/*
 * Holds the settings, colours and pens for a chart drawing of price targets (a take-profit level,
 * a stop-loss level and an entry level) and moves them between the drawing and the settings UI.
 * The Settings and ContextSettings getters build lists of setting items from the current state,
 * and their setters read edited items back, write the price levels into Points and finish with
 * SettingsChanged. The fill colours and the Long/Short mode together decide which brush paints the
 * area above and below the entry, so every change to either runs the brush re-mapping. Setting
 * items are linked by relations, so changing one item re-labels, enables or re-limits another
 * while the dialog is open.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System;
using System.Linq;
using Font = System.Drawing.Font;
using TradingPlatform.BusinessLayer.Localization;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class PriceTargetsDataCacheTool : DataCacheTool
    {
        private const string topPointName = "TopPoint";
        private const string middlePointName = "MiddlePoint";
        private const string bottomPointName = "BottomPoint";

        /// <summary>
        /// Backing value only; the UseAccountBalance getter also requires AccaountAvailable, so a
        /// stored true has no effect while no account is available.
        /// </summary>
        private bool useAccountBalance;
        private Color tpFillColor;
        /// <summary>
        /// Owned by this class: the TPFillColor setter disposes the previous brush before making a
        /// new one, so callers must not keep a brush they got from TPFillBrush across a colour
        /// change.
        /// </summary>
        private SolidBrush tpFillBrush;
        private Color slFillColor;
        private SolidBrush slFillBrush;
        private PriceTargetsMode selectedMode;

        public override DrawingType Type => DrawingType.PriceTargets;

        internal bool UseAccountBalance
        {
            get { return AccaountAvailable && useAccountBalance; }
            private set { useAccountBalance = value; }
        }
        internal bool AccaountAvailable { get; set; }
        internal double CustomBalance { get; set; }
        internal RiskUnitValue RiskUnit { get; set; }
        internal double Risk { get; set; }

        internal bool EnableAlwaysShowStats { get; set; }

        public Color TPFillColor
        {
            get { return tpFillColor; }
            set
            {
                tpFillColor = value;
                // The new brush must be passed to OnTradeLinesChanged(SelectedMode) afterwards,
                // otherwise UpAreaBrush or DownAreaBrush would still point at the brush just
                // disposed.
                tpFillBrush?.Dispose();
                tpFillBrush = new SolidBrush(tpFillColor);
                OnTradeLinesChanged(SelectedMode);
            }
        }
        public SolidBrush TPFillBrush { get { return tpFillBrush; } }

        public Color SLFillColor
        {
            get { return slFillColor; }
            set
            {
                slFillColor = value;
                // Same ownership rule as the TP brush; the re-mapping call below keeps the area
                // brushes on the live instance.
                slFillBrush?.Dispose();
                slFillBrush = new SolidBrush(slFillColor);
                OnTradeLinesChanged(SelectedMode);
            }
        }
        public SolidBrush SLFillBrush { get { return slFillBrush; } }

        /// <summary>
        /// Chosen by OnTradeLinesChanged(PriceTargetsMode): in Long mode this is the TP brush and
        /// in Short mode the SL brush; DownAreaBrush is always the other one.
        /// </summary>
        internal SolidBrush UpAreaBrush { get; private set; }
        internal SolidBrush DownAreaBrush { get; private set; }

        internal Pen ArrowPen { get; private set; }

        internal PriceTargetsMode SelectedMode
        {
            get { return selectedMode; }
            // Every assignment, even of the same value, re-maps the area brushes for the new mode.
            set
            {
                selectedMode = value;
                OnTradeLinesChanged(selectedMode);
            }
        }
        internal LabelViewValue LabelView { get; set; }
        internal LabelPositionValue LabelPosition { get; set; }
        internal VolumeAssetValue SelectedVolumAsset { get; set; }

        public PriceTargetsDataCacheTool()
        {
            // Defaults: a balance of 1000 with a risk of 10 percent of it.
            CustomBalance = 1000;
            Risk = 10;
            RiskUnit = RiskUnitValue.Percent;
            // Alpha 50 of 255 makes both areas mostly transparent. TP is set first, while
            // SLFillBrush is still null, so DownAreaBrush stays null until the SL colour is set on
            // the next line.
            TPFillColor = Color.FromArgb(50, 55, 219, 186);
            SLFillColor = Color.FromArgb(50, 235, 96, 47);
            LabelView = LabelViewValue.AbsoluteAndPercents;
            LabelPosition = LabelPositionValue.InsideLong;
            EnableAlwaysShowStats = false;
            // Assigned after both colours so the Long mapping is applied with both brushes already
            // created.
            SelectedMode = PriceTargetsMode.Long;
            // Dashed pen two pixels wide in the drawing colour, ending in an unfilled 5 by 5 arrow
            // head.
            ArrowPen = Utils.ProcessPen(Color, 2, LineStyle.Dash);
            ArrowPen.CustomEndCap = new AdjustableArrowCap(5, 5, false);
            // Four points are allocated although the user places only two (see
            // Min/MaxPointsCount); the code here reads index 0 as TP, 2 as SL and 3 as entry, with
            // the price at [1].
            InitPoints(4);
            InitBlock();
        }

        public override int MinPointsCount { get => 2; }
        public override int MaxPointsCount { get => 2; }

        public override IList<SettingItem> ContextSettings
        {
            get
            {
                // Builds the short list shown in the context menu: the base items plus a line
                // colour and a paired TP/SL area colour, both with sort order 0.
                IList<SettingItem> settings = base.ContextSettings;
                SettingsHolder settingsHolder = new SettingsHolder(settings);

                // The base colour item is kept but only shown in the simplified view, since the
                // added line colour item below covers it.
                if (settingsHolder.TryGetValue(line1, out SettingItem settingColor))
                    settingColor.VisibilityMode = VisibilityMode.Simplified;

                settings.Add(new SettingItemColor(lineColor, Color, 0)
                {
                    Text = "Line Color".Localize()
                });

                settings.Add(new SettingItemPairColor(areaColor, new PairColor(TPFillColor, SLFillColor, "TP".Localize(), "SL".Localize()), 0)
                {
                    Text = "Area Color".Localize()
                });

                return settings;
            }
            set
            {
                // Unlike the Settings setter, the line colour here is applied whatever the change
                // reason, and the pen colour is kept equal to Color.
                base.ContextSettings = value;
                Dictionary<string, SettingItem> settings = new SettingsHolder(value);
                if (settings.TryGetValue(lineColor, out SettingItem lineColor1))
                {
                    ArrowPen.Color = (Color)lineColor1.Value;
                    Color = (Color)lineColor1.Value;
                }
                if (settings.TryGetValue(areaColor, out SettingItem areaColor1))
                {
                    PairColor areaColor = (PairColor)areaColor1.Value;
                    // Going through the colour setters disposes the old brushes and re-maps the
                    // area brushes for the current mode.
                    TPFillColor = areaColor.Color1;
                    SLFillColor = areaColor.Color2;
                }

                SettingsChanged();
            }
        }
        public override IList<SettingItem> Settings
        {
            get
            {
                // Builds the full settings list; the numbers passed to each item (40, 50 and up to
                // 85) set their order, and the price and volume groups are added only when a
                // symbol is set and all four points exist.
                IList<SettingItem> settings = base.Settings;
                SettingsHolder settingsHolder = new SettingsHolder(settings);

                if (settingsHolder.TryGetValue(line1, out SettingItem settingColor))
                    settingColor.VisibilityMode = VisibilityMode.Simplified;
                if (settingsHolder.TryGetValue(line2, out SettingItem settingWidth))
                    settingWidth.VisibilityMode = VisibilityMode.Simplified;


                settings.Add(new SettingItemColor(lineColor, Color, 40)
                {
                    Text = "Line Color".Localize()
                });

                settings.Add(new SettingItemPairColor(areaColor, new PairColor(TPFillColor, SLFillColor, "TP".Localize(), "SL".Localize()), 50)
                {
                    Text = "Area Color".Localize()
                });

                settings.Add(new SettingItemFont(QuoteLabelFont, Font, 60)
                {
                    Text = "Labels Font".Localize()
                });

                // Item values 0 and 1 match PriceTargetsMode.Long and Short, so the setter can
                // cast the selected value straight back to the enum.
                settings.Add(new SettingItemRadioLocalized(selectedModeTag, new SelectItem("Label", (int)SelectedMode), new List<SelectItem>()
                {
                    new SelectItem("Long".Localize(), 0),
                    new SelectItem("Short".Localize(), 1)
                }, 70)
                {
                    Text = "Mode".Localize()
                });

                // Values 0 to 2 match VolumeAssetValue Lot, UnitsInAssets and UnitsInConvex in
                // that order.
                settings.Add(new SettingItemSelectorLocalized(volumeAssetsTag, new SelectItem("Label", (int)SelectedVolumAsset), new List<SelectItem>()
                {
                    new SelectItem("Size in Lots".Localize(), 0),
                    new SelectItem("Size in Units".Localize(), 1),
                    new SelectItem("Size in Convex".Localize(), 2)
                }, 75)
                {
                    Text = "Units in Assets".Localize()
                });

                // Only three of the LabelViewValue members are offered; each item carries the enum
                // value directly instead of its position.
                settings.Add(new SettingItemSelectorLocalized(labelsViewTag, new SelectItem("Label", (int)LabelView), new List<SelectItem>()
                {
                    new SelectItem("Volume", (int)LabelViewValue.OnlyAbsolute),
                    new SelectItem("Percent", (int)LabelViewValue.OnlyPercents),
                    new SelectItem("All", (int)LabelViewValue.AbsoluteAndPercents)
                }, 80)
                {
                    Text = "Label View".Localize()
                });

                settings.Add(new SettingItemBoolean(alwaysShowStatsTag, EnableAlwaysShowStats, 0)
                {
                    Text = "Always show Statistics".Localize()
                });

                // Values 0 to 2 match LabelPositionValue InsideLong, OutsideLong and InsideShort.
                settings.Add(new SettingItemSelectorLocalized(labelsPositionTag, new SelectItem("Label", (int)LabelPosition), new List<SelectItem>()
                {
                    new SelectItem("Long", 0),
                    new SelectItem("Outside", 1),
                    new SelectItem("Inside Short", 2)
                }, 85)
                {
                    Text = "Statistics Position".Localize()
                });

                // Price settings
                if (Symbol != null && Points.Length >= 4)
                {
                    var tpSLPoints = new SettingItemSeparatorGroup("", 0);
                    // Precision derived by CoreMath from the tick size; the three price items are
                    // rounded to it and step by one tick, with one tick as the lowest allowed
                    // price.
                    int numDecimalPlaces = CoreMath.GetValuePrecision((decimal)Symbol.TickSize);

                    // Entry price from Points[3]. Its label depends on the mode, and the relation
                    // on the mode item re-runs OnTradeLinesChanged so the label follows a
                    // Long/Short switch before the dialog is applied.
                    settings.Add(new SettingItemDouble(entryPositionTag, Math.Round(Points[3][1], numDecimalPlaces), 0)
                    {
                        Minimum = Symbol.TickSize,
                        Increment = Symbol.TickSize,
                        DecimalPlaces = numDecimalPlaces,
                        SeparatorGroup = tpSLPoints,
                        Text = OnTradeLinesChanged(entryPositionTag),
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>() { { selectedModeTag, new List<object>() } },
                            OnTradeLinesChanged
                        )
                    });

                    // TP price from Points[0]; its label is fixed, so it needs no relation.
                    settings.Add(new SettingItemDouble(tpPriceLevelTag, Math.Round(Points[0][1], numDecimalPlaces), 0)
                    {
                        Minimum = Symbol.TickSize,
                        Increment = Symbol.TickSize,
                        DecimalPlaces = numDecimalPlaces,
                        SeparatorGroup = tpSLPoints,
                        Text = "TP".Localize()
                    });

                    // SL price from Points[2], with a mode-dependent label kept current through
                    // the same relation as the entry item.
                    settings.Add(new SettingItemDouble(slPriceLevelTag, Math.Round(Points[2][1], numDecimalPlaces), 0)
                    {
                        Minimum = Symbol.TickSize,
                        Increment = Symbol.TickSize,
                        DecimalPlaces = numDecimalPlaces,
                        SeparatorGroup = tpSLPoints,
                        Text = OnTradeLinesChanged(slPriceLevelTag),
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>() { { selectedModeTag, new List<object>() } },
                            OnTradeLinesChanged
                        )
                    });
                    // Volume settings

                    var volumeGroup = new SettingItemSeparatorGroup("", 0);

                    // Greyed out when no account is available; its value comes from the
                    // UseAccountBalance getter, so it shows false in that case.
                    settings.Add(new SettingItemBoolean(useAccountBalanceTag, UseAccountBalance, 0)
                    {
                        Text = "Use Account balance".Localize(),
                        SeparatorGroup = volumeGroup,
                        Enabled = AccaountAvailable
                    });

                    // Editable only while the account balance is not used; the relation flips
                    // Enabled each time the checkbox changes, e.g. ticking it disables this field.
                    settings.Add(new SettingItemDouble(customBalanceTag, CustomBalance, 0)
                    {
                        Text = "User Balance".Localize(),
                        Minimum = 0,
                        Increment = 1,
                        Enabled = !UseAccountBalance,
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>() { { useAccountBalanceTag, new List<object>() } },
                            p => { p.DependentItem.Enabled = !(bool)p.ChangedItem.Value; return true; }),
                        SeparatorGroup = volumeGroup
                    });

                    var riskUnitItems = new List<SelectItem>
                    {
                        new SelectItem("%", (int)RiskUnitValue.Percent),
                        new SelectItem("Units", (int)RiskUnitValue.Money)
                    };

                    // The current RiskUnit is looked up by value among the two items to preselect
                    // it.
                    settings.Add(new SettingItemSelectorLocalized(riskUnitTag, riskUnitItems.GetItemByValue((int)RiskUnit), riskUnitItems, 0)
                    {
                        Text = "Risk management",
                        SeparatorGroup = volumeGroup
                    });

                    // The upper limit depends on the unit: 100 for Percent and 1,000,000 for
                    // Money. The relation recomputes it when the unit selector changes, so
                    // switching from Money to Percent lowers the limit to 100.
                    settings.Add(new SettingItemDouble(riskValueTag, Risk, 0)
                    {
                        Text = riskValueTag.Localize(),
                        Minimum = 0,
                        Increment = 1,
                        Maximum = RiskUnit == RiskUnitValue.Percent ? 100 : 1000000,
                        Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>>() { { riskUnitTag, new List<object>() } },
                            p =>
                            {
                                var item = p.DependentItem as SettingItemDouble;
                                // Casts assume the changed item is the risk unit selector holding
                                // a SelectItem, which holds as long as the relation lists only
                                // riskUnitTag.
                                var selectItem = (SelectItem)(p.ChangedItem as SettingItemSelectorLocalized).Value;
                                var value = (RiskUnitValue)selectItem.Value;
                                item.Maximum = value == RiskUnitValue.Percent ? 100 : 1000000;
                                return true;
                            }),
                        SeparatorGroup = volumeGroup
                    });
                }
                return settings;
            }
            set
            {
                // Applies the base items first, then reads each item back when present; missing
                // items leave the current value unchanged.
                base.Settings = value;
                SettingsHolder settingsHolder = new SettingsHolder(value);

                if (settingsHolder.TryGetValue(areaColor, out SettingItem areaColor1))
                {
                    PairColor areaColor = (PairColor)areaColor1.Value;
                    // Colours are applied before the mode, and SelectedMode below re-maps the area
                    // brushes again either way.
                    TPFillColor = areaColor.Color1;
                    SLFillColor = areaColor.Color2;
                }

                if (settingsHolder.TryGetValue(lineColor, out SettingItem lineColor1))
                {
                    // Only an edit made by the user changes the line colour; items changed for any
                    // other reason keep the current pen and drawing colour.
                    if (lineColor1.ValueChangingReason == SettingItemValueChangingReason.User)
                    {
                        ArrowPen.Color = (Color)lineColor1.Value;
                        Color = (Color)lineColor1.Value;
                    }
                }

                if (settingsHolder.TryGetValue(selectedModeTag, out SettingItem selectedMode))
                {
                    // The radio value is a SelectItem whose Value is the enum number, so 0 becomes
                    // Long and 1 becomes Short.
                    SelectedMode = (PriceTargetsMode)((SelectItem)selectedMode.Value).Value;
                }

                if (settingsHolder.TryGetValue(volumeAssetsTag, out SettingItem volumeAssets))
                {
                    SelectedVolumAsset = (VolumeAssetValue)((SelectItem)volumeAssets.Value).Value;
                }

                if (settingsHolder.TryGetValue(QuoteLabelFont, out SettingItem quoteLabelFont))
                {
                    Font = (Font)quoteLabelFont.Value;
                }

                if (settingsHolder.TryGetValue(labelsViewTag, out SettingItem labelsView))
                {
                    LabelView = (LabelViewValue)((SelectItem)labelsView.Value).Value;
                }

                if (settingsHolder.TryGetValue(alwaysShowStatsTag, out SettingItem alwaysShowStats))
                {
                    EnableAlwaysShowStats = (bool)alwaysShowStats.Value;
                }

                if (settingsHolder.TryGetValue(labelsPositionTag, out SettingItem labelsPosition))
                {
                    LabelPosition = (LabelPositionValue)((SelectItem)labelsPosition.Value).Value;
                }

                // Price settings

                if (Symbol != null && Points.Length >= 4)
                {
                    if (settingsHolder.TryGetValue(tpPriceLevelTag, out SettingItem priceMoveParam1))
                    {
                        // Only the price component [1] is changed; the point's other coordinate
                        // stays as it is.
                        Points[0][1] = (double)priceMoveParam1.Value;
                    }
                    if (settingsHolder.TryGetValue(slPriceLevelTag, out SettingItem priceMoveParam2))
                    {
                        Points[2][1] = (double)priceMoveParam2.Value;
                    }
                    if (settingsHolder.TryGetValue(entryPositionTag, out SettingItem priceMoveParam99))
                    {
                        Points[3][1] = (double)priceMoveParam99.Value;
                    }
                }

                if (settingsHolder.TryGetValue(useAccountBalanceTag, out SettingItem useAccountBalance))
                {
                    // Stores the raw flag; the getter still returns false while AccaountAvailable
                    // is false.
                    UseAccountBalance = (bool)useAccountBalance.Value;
                }
                if (settingsHolder.TryGetValue(customBalanceTag, out SettingItem customBalance))
                {
                    CustomBalance = (double)customBalance.Value;
                }
                if (settingsHolder.TryGetValue(riskValueTag, out SettingItem risk))
                {
                    Risk = (double)risk.Value;
                }
                if (settingsHolder.TryGetValue(riskUnitTag, out SettingItem riskUnit))
                {
                    // The unit is stored after the risk value and does not rescale it, so 10
                    // percent becomes 10 money units when the unit changes.
                    RiskUnit = (RiskUnitValue)((SelectItem)riskUnit.Value).Value;
                }

                // Called once after all values are applied, so any dependent processing sees the
                // full new state.
                SettingsChanged();
            }
        }

        public override IList<SettingItem> DefaultSetting
        {
            get
            {
                // Default settings drop the three price items so restoring defaults never moves
                // the drawing's TP, SL or entry levels.
                Dictionary<string, SettingItem> settings = new SettingsHolder(base.DefaultSetting);
                settings.Remove(entryPositionTag);
                settings.Remove(tpPriceLevelTag);
                settings.Remove(slPriceLevelTag);
                return settings.Values.ToList();
            }
        }

        /// <summary>
        /// Returns the label for a price item: in Long mode the entry item reads "Stop Loss, Take
        /// Profit" and the SL item "Take Profit, Stop Loss", and in Short mode the two are swapped;
        /// any other tag gets an empty string.
        /// </summary>
        private string OnTradeLinesChanged(string parameter)
        {
            if (parameter == entryPositionTag)
            {
                if (SelectedMode != PriceTargetsMode.Long)
                    return "Take Profit, Stop Loss".Localize();
                else
                    return "Stop Loss, Take Profit".Localize();
            }
            else if (parameter == slPriceLevelTag)
            {
                if (SelectedMode != PriceTargetsMode.Long)
                    return "Stop Loss, Take Profit".Localize();
                else
                    return "Take Profit, Stop Loss".Localize();
            }
            return string.Empty;
        }

        /// <summary>
        /// Maps the fill brushes to the areas: Long paints the upper area with the TP brush and the
        /// lower with SL, Short does the opposite. Any other value leaves both area brushes as they
        /// were.
        /// </summary>
        private void OnTradeLinesChanged(PriceTargetsMode mode)
        {
            switch (mode)
            {
                case PriceTargetsMode.Long:
                {
                    UpAreaBrush = TPFillBrush;
                    DownAreaBrush = SLFillBrush;
                    break;
                }
                case PriceTargetsMode.Short:
                {
                    UpAreaBrush = SLFillBrush;
                    DownAreaBrush = TPFillBrush;
                    break;
                }
            }
        }

        /// <summary>
        /// Relation callback for the mode item: re-labels the dependent price item by its name
        /// through the string overload and refreshes it. Exceptions are logged, not thrown, so a
        /// failing update cannot break the settings dialog.
        /// </summary>
        private bool OnTradeLinesChanged(SettingItemRelationParameters p)
        {
            bool result = false;
            try
            {
                p.DependentItem.Text = OnTradeLinesChanged(p.DependentItem.Name);
                p.DependentItem.Update();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return result;
        }

        /// <summary>
        /// The numbers are the values stored in the Mode radio items and cast back in the Settings
        /// setter, so they must stay 0 and 1.
        /// </summary>
        public enum PriceTargetsMode
        {
            Long = 0,
            Short = 1
        }

        /// <summary>
        /// AbsoluteAndPercents, OnlyAbsolute and OnlyPercents are the values offered in the Label
        /// View selector; their numbers are stored in its items.
        /// </summary>
        internal enum LabelViewValue
        {
            AbsoluteAndPercents = 0,
            OnlyAbsolute = 1,
            OnlyPercents = 2,
            Common = 3,
            Extended = 4,
            NoShow = 5,
            Default = 6
        }
        /// <summary>
        /// The first three members, with numbers 0 to 2, are the ones offered in the Statistics
        /// Position selector, which stores these numbers.
        /// </summary>
        internal enum LabelPositionValue
        {
            InsideLong = 0,
            OutsideLong = 1,
            InsideShort = 2,
            Left = 3,
            Right = 4,
            Default = 5
        }

        /// <summary>
        /// Numbers match the Units in Assets selector items in order, so reordering the members
        /// would change how saved selections are read.
        /// </summary>
        internal enum VolumeAssetValue
        {
            Lot = 0,
            UnitsInAssets = 1,
            UnitsInConvex = 2
        }

        /// <summary>
        /// Percent limits the risk value to 100 and Money to 1,000,000 in the settings dialog.
        /// </summary>
        internal enum RiskUnitValue
        {
            Percent = 0,
            Money = 1
        }
    }
}
