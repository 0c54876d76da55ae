/*
 * Keeps the display settings for an imbalance info box: which rows are shown, the divergence
 * filter and its bar count, the font, and one color per row with a matching solid brush to draw
 * with. Each private color property rebuilds its brush only when the color really changes, so
 * drawing code reads the public brushes, never the colors. The Settings property turns this state
 * into platform setting items for the settings dialog and reads such a list back by item name.
 * OnThemeChanged resets every color from the selected theme, and Dispose releases the current
 * brushes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Localization;
using ImbalanceDrawing;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;

namespace ImbalanceInfo
{
    internal class ImbalanceInfoBox : ICustomizable, IThemeChanged, IDisposable
    {
        internal const string ImbalanceInfoBoxEnabledKey = "ImbalanceInfoBoxEnabled";

        private bool enabled;

        private bool showLabels;

        private bool showClusterVolume;

        private bool showClusterDelta;

        private bool showDeltaChange;

        private bool showHighLowRatio;

        private bool showDeltaDivergence;

        /// <summary>
        /// Number of bars for the high/low divergence filter. The constructor sets it to 3, and
        /// only the settings editor limits it to at least 1, because the property itself accepts
        /// any integer.
        /// </summary>
        private int highLowDeltaDivergenceBarsCount;

        /// <summary>
        /// Selected divergence filter. It is Simple by default, and HighLowBars is the only choice
        /// that makes the bar count setting visible.
        /// </summary>
        private DeltaDivergenceFilterType deltaDivergenceFilter;

        /// <summary>
        /// Each color field is paired with the brush field after it. The color is kept to detect
        /// changes and to fill the settings dialog, and the brush is what gets drawn with.
        /// </summary>
        private Color defaultColor;

        private Brush clusterDefaultBrush;

        private Color clusterVolumeColor;

        private Brush clusterVolumeBrush;

        private Color clusterDeltaPositiveColor;

        private Brush clusterDeltaPositiveBrush;

        private Color clusterDeltaNegativeColor;

        private Brush clusterDeltaNegativeBrush;

        private Color clusterDeltaChangePositiveColor;

        private Brush clusterDeltaChangePositiveBrush;

        private Color clusterDeltaChangeNegativeColor;

        private Brush clusterDeltaChangeNegativeBrush;

        private Color clusterHLRatioColor;

        private Brush clusterHLRatioBrush;

        private Color clusterDeltaDivergencePositiveColor;

        private Brush clusterDeltaDivergencePositiveBrush;

        private Color clusterDeltaDivergenceNegativeColor;

        private Brush clusterDeltaDivergenceNegativeBrush;

        /// <summary>
        /// Font wrapper. The settings setter swaps the raw font inside it instead of replacing it,
        /// so the same wrapper object stays in use.
        /// </summary>
        private ScalableFont font;

        /// <summary>
        /// Stored and exposed only. It is set to true by the constructor and changed only by the
        /// settings setter.
        /// </summary>
        private bool useScalingFont;

        public bool Enabled
        {
            get
            {
                return enabled;
            }
            set
            {
                enabled = value;
            }
        }

        public bool ShowLabels
        {
            get
            {
                return showLabels;
            }
            set
            {
                showLabels = value;
            }
        }

        public bool ShowClusterVolume
        {
            get
            {
                return showClusterVolume;
            }
            set
            {
                showClusterVolume = value;
            }
        }

        public bool ShowClusterDelta
        {
            get
            {
                return showClusterDelta;
            }
            set
            {
                showClusterDelta = value;
            }
        }

        public bool ShowDeltaChange
        {
            get
            {
                return showDeltaChange;
            }
            set
            {
                showDeltaChange = value;
            }
        }

        public bool ShowHighLowRatio
        {
            get
            {
                return showHighLowRatio;
            }
            set
            {
                showHighLowRatio = value;
            }
        }

        public bool ShowDeltaDivergence
        {
            get
            {
                return showDeltaDivergence;
            }
            set
            {
                showDeltaDivergence = value;
            }
        }

        public int HighLowDeltaDivergenceBarsCount
        {
            get
            {
                return highLowDeltaDivergenceBarsCount;
            }
            set
            {
                highLowDeltaDivergenceBarsCount = value;
            }
        }

        public DeltaDivergenceFilterType DeltaDivergenceFilter
        {
            get
            {
                return deltaDivergenceFilter;
            }
            set
            {
                deltaDivergenceFilter = value;
            }
        }

        private Color DefaultColor
        {
            get
            {
                return defaultColor;
            }
            set
            {
                // Comparing first means that assigning an unchanged color, as OnThemeChanged or
                // the Settings setter may do, keeps the existing brush instead of creating a new
                // one. Every color property below follows the same pattern.
                if (defaultColor != value)
                {
                    defaultColor = value;
                    ClusterDefaultBrush = new SolidBrush(value);
                }
            }
        }

        /// <summary>
        /// Built from DefaultColor. Its setter is private, so it changes only when that color
        /// changes.
        /// </summary>
        public Brush ClusterDefaultBrush
        {
            get
            {
                return clusterDefaultBrush;
            }
            private set
            {
                clusterDefaultBrush = value;
            }
        }

        private Color ClusterVolumeColor
        {
            get
            {
                return clusterVolumeColor;
            }
            set
            {
                if (clusterVolumeColor != value)
                {
                    clusterVolumeColor = value;
                    ClusterVolumeBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterVolumeBrush
        {
            get
            {
                return clusterVolumeBrush;
            }
            private set
            {
                clusterVolumeBrush = value;
            }
        }

        private Color ClusterDeltaPositiveColor
        {
            get
            {
                return clusterDeltaPositiveColor;
            }
            set
            {
                if (clusterDeltaPositiveColor != value)
                {
                    clusterDeltaPositiveColor = value;
                    ClusterDeltaPositiveBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaPositiveBrush
        {
            get
            {
                return clusterDeltaPositiveBrush;
            }
            private set
            {
                clusterDeltaPositiveBrush = value;
            }
        }

        private Color ClusterDeltaNegativeColor
        {
            get
            {
                return clusterDeltaNegativeColor;
            }
            set
            {
                if (clusterDeltaNegativeColor != value)
                {
                    clusterDeltaNegativeColor = value;
                    ClusterDeltaNegativeBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaNegativeBrush
        {
            get
            {
                return clusterDeltaNegativeBrush;
            }
            private set
            {
                clusterDeltaNegativeBrush = value;
            }
        }

        private Color ClusterDeltaСhangePositiveColor
        {
            get
            {
                return clusterDeltaChangePositiveColor;
            }
            set
            {
                if (clusterDeltaChangePositiveColor != value)
                {
                    clusterDeltaChangePositiveColor = value;
                    ClusterDeltaСhangePositiveBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaСhangePositiveBrush
        {
            get
            {
                return clusterDeltaChangePositiveBrush;
            }
            private set
            {
                clusterDeltaChangePositiveBrush = value;
            }
        }

        private Color ClusterDeltaСhangeNegativeColor
        {
            get
            {
                return clusterDeltaChangeNegativeColor;
            }
            set
            {
                if (clusterDeltaChangeNegativeColor != value)
                {
                    clusterDeltaChangeNegativeColor = value;
                    ClusterDeltaСhangeNegativeBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaСhangeNegativeBrush
        {
            get
            {
                return clusterDeltaChangeNegativeBrush;
            }
            private set
            {
                clusterDeltaChangeNegativeBrush = value;
            }
        }

        private Color ClusterHLRatioColor
        {
            get
            {
                return clusterHLRatioColor;
            }
            set
            {
                if (clusterHLRatioColor != value)
                {
                    clusterHLRatioColor = value;
                    ClusterHLRatioBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterHLRatioBrush
        {
            get
            {
                return clusterHLRatioBrush;
            }
            private set
            {
                clusterHLRatioBrush = value;
            }
        }

        private Color ClusterDeltaDivergencePositiveColor
        {
            get
            {
                return clusterDeltaDivergencePositiveColor;
            }
            set
            {
                if (clusterDeltaDivergencePositiveColor != value)
                {
                    clusterDeltaDivergencePositiveColor = value;
                    ClusterDeltaDivergencePositiveBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaDivergencePositiveBrush
        {
            get
            {
                return clusterDeltaDivergencePositiveBrush;
            }
            private set
            {
                clusterDeltaDivergencePositiveBrush = value;
            }
        }

        private Color ClusterDeltaDivergenceNegativeColor
        {
            get
            {
                return clusterDeltaDivergenceNegativeColor;
            }
            set
            {
                if (clusterDeltaDivergenceNegativeColor != value)
                {
                    clusterDeltaDivergenceNegativeColor = value;
                    ClusterDeltaDivergenceNegativeBrush = new SolidBrush(value);
                }
            }
        }

        public Brush ClusterDeltaDivergenceNegativeBrush
        {
            get
            {
                return clusterDeltaDivergenceNegativeBrush;
            }
            private set
            {
                clusterDeltaDivergenceNegativeBrush = value;
            }
        }

        public ScalableFont Font
        {
            get
            {
                return font;
            }
            private set
            {
                font = value;
            }
        }

        public bool UseScalingFont
        {
            get
            {
                return useScalingFont;
            }
            private set
            {
                useScalingFont = value;
            }
        }

        /// <summary>
        /// Defaults: the box is disabled, labels and every row are shown, and the Simple filter
        /// works over 3 bars, with a 7-point font in the localized default family and font scaling
        /// on. OnThemeChanged runs last to set all colors and so create the brushes, as long as
        /// each theme color differs from the field's initial value.
        /// </summary>
        public ImbalanceInfoBox()
        {
            Enabled = false;
            ShowLabels = true;
            ShowClusterVolume = true;
            ShowClusterDelta = true;
            ShowDeltaChange = true;
            ShowHighLowRatio = true;
            ShowDeltaDivergence = true;
            DeltaDivergenceFilter = DeltaDivergenceFilterType.Simple;
            HighLowDeltaDivergenceBarsCount = 3;
            Font = new ScalableFont(new Font(LocalizedStrings.DefaultFontFamily(), 7f));
            UseScalingFont = true;
            OnThemeChanged();
        }

        /// <summary>
        /// Builds a fresh list on every read. The third constructor argument is the sort index,
        /// from 0 for the Enabled switch to 10 for the scaling-font flag, and it fixes the order of
        /// the items in the dialog.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> list = new List<SettingItem>();
                // One relation shared by most items. It links each dependent item to the item
                // named by EnabledName having the single value true, so those items follow the
                // Enabled switch.
                SettingItemRelationEnability settingItemRelationEnability = new SettingItemRelationEnability(LocalizedStrings.EnabledName(), new object[] { true });
                list.Add(new SettingItemBooleanSwitcher(LocalizedStrings.EnabledName(), Enabled, 0)
                {
                    Text = loc._(LocalizedStrings.EnabledText(), null, LocalizedStrings.LocalizationContext())
                });
                list.Add(new SettingItemBoolean(LocalizedStrings.ShowLabelsName(), ShowLabels, 1)
                {
                    Text = loc._(LocalizedStrings.ShowLabelsText(), null, LocalizedStrings.LocalizationContext()),
                    Relation = settingItemRelationEnability
                });
                // Has no check box, so there is no Show flag for the default color, and the setter
                // reads back only the color.
                list.Add(new SettingItemColor(LocalizedStrings.DefaultColorName(), DefaultColor, 1)
                {
                    Text = loc._(LocalizedStrings.DefaultColorText(), null, LocalizedStrings.LocalizationContext()),
                    Relation = settingItemRelationEnability
                });
                // Rows with a check box carry two values: the color or color pair, and the Checked
                // flag, which mirrors the matching Show property. The setter reads both back, and
                // the positive color goes first as Color1 with the negative as Color2.
                list.Add(new SettingItemPairColor(LocalizedStrings.DeltaDivergenceName(), new PairColor(ClusterDeltaDivergencePositiveColor, ClusterDeltaDivergenceNegativeColor, loc._(LocalizedStrings.PositiveText(), null, LocalizedStrings.LocalizationContext()), loc._(LocalizedStrings.NegativeText(), null, LocalizedStrings.LocalizationContext())), 2)
                {
                    Text = loc._(LocalizedStrings.DeltaDivergenceText(), null, LocalizedStrings.LocalizationContext()),
                    WithCheckBox = true,
                    Checked = ShowDeltaDivergence,
                    Relation = settingItemRelationEnability
                });
                // The current value is the enum cast to int, and the options are listed as 0 and
                // 1. The selection and the setter's cast back line up only if Simple and
                // HighLowBars have those integer values.
                list.Add(new SettingItemSelectorLocalized(LocalizedStrings.DeltaDivergenceFilterName(), new SelectItem(LocalizedStrings.DeltaDivergenceFilterSelectText(), (int)DeltaDivergenceFilter), new List<SelectItem>
                {
                    new SelectItem(loc._(EnumExtensions.GetDescription(DeltaDivergenceFilterType.Simple), null, LocalizedStrings.LocalizationContext()), 0),
                    new SelectItem(loc._(EnumExtensions.GetDescription(DeltaDivergenceFilterType.HighLowBars), null, LocalizedStrings.LocalizationContext()), 1)
                }, 3)
                {
                    Text = loc._(LocalizedStrings.DeltaDivergenceFilterText(), null, LocalizedStrings.LocalizationContext()),
                    Relation = CreateRelation(IsDeltaDivergenceFilterVisible, LocalizedStrings.EnabledName(), LocalizedStrings.DeltaDivergenceName())
                });
                // Minimum 1 restricts only the editor, and the setter assigns whatever integer
                // arrives. Example: enabled, divergence checked and HighLowBars selected shows
                // this item, while switching the filter to Simple hides it.
                list.Add(new SettingItemInteger(LocalizedStrings.BarsCountName(), HighLowDeltaDivergenceBarsCount, 4)
                {
                    Text = loc._(LocalizedStrings.BarsCountText(), null, LocalizedStrings.LocalizationContext()),
                    Minimum = 1,
                    Increment = 1,
                    Relation = CreateRelation(IsBarsCountVisible, LocalizedStrings.EnabledName(), LocalizedStrings.DeltaDivergenceName(), LocalizedStrings.DeltaDivergenceFilterName())
                });
                // A single color with a check box, unlike the divergence, delta and delta-change
                // rows, which carry a positive and a negative color pair.
                list.Add(new SettingItemColor(LocalizedStrings.HighLowRatioName(), ClusterHLRatioColor, 5)
                {
                    Text = loc._(LocalizedStrings.HighLowRatioText(), null, LocalizedStrings.LocalizationContext()),
                    WithCheckBox = true,
                    Checked = ShowHighLowRatio,
                    Relation = settingItemRelationEnability
                });
                list.Add(new SettingItemColor(LocalizedStrings.ClusterVolumeName(), ClusterVolumeColor, 6)
                {
                    Text = loc._(LocalizedStrings.ClusterVolumeText(), null, LocalizedStrings.LocalizationContext()),
                    WithCheckBox = true,
                    Checked = ShowClusterVolume,
                    Relation = settingItemRelationEnability
                });
                list.Add(new SettingItemPairColor(LocalizedStrings.ClusterDeltaName(), new PairColor(ClusterDeltaPositiveColor, ClusterDeltaNegativeColor, loc._(LocalizedStrings.PositiveText(), null, LocalizedStrings.LocalizationContext()), loc._(LocalizedStrings.NegativeText(), null, LocalizedStrings.LocalizationContext())), 7)
                {
                    Text = loc._(LocalizedStrings.ClusterDeltaText(), null, LocalizedStrings.LocalizationContext()),
                    WithCheckBox = true,
                    Checked = ShowClusterDelta,
                    Relation = settingItemRelationEnability
                });
                list.Add(new SettingItemPairColor(LocalizedStrings.DeltaChangeName(), new PairColor(ClusterDeltaСhangePositiveColor, ClusterDeltaСhangeNegativeColor, loc._(LocalizedStrings.PositiveText(), null, LocalizedStrings.LocalizationContext()), loc._(LocalizedStrings.NegativeText(), null, LocalizedStrings.LocalizationContext())), 8)
                {
                    Text = loc._(LocalizedStrings.DeltaChangeText(), null, LocalizedStrings.LocalizationContext()),
                    WithCheckBox = true,
                    Checked = ShowDeltaChange,
                    Relation = settingItemRelationEnability
                });
                // Offers the raw font from inside the scalable wrapper. This item and the scaling
                // flag below have no relation, so they stay editable while the box is disabled.
                list.Add(new SettingItemFont(LocalizedStrings.FontName(), Font.RawFont, 9)
                {
                    Text = loc._(LocalizedStrings.FontName(), null, LocalizedStrings.LocalizationContext())
                });
                list.Add(new SettingItemBoolean(LocalizedStrings.UseScalingFontName(), UseScalingFont, 10)
                {
                    Text = loc._(LocalizedStrings.UseScalingFontText(), null, LocalizedStrings.LocalizationContext())
                });
                return list;
            }
            set
            {
                // Indexes the incoming items by name. Any item missing from the list leaves its
                // property unchanged, so a partial list updates only what it names.
                Dictionary<string, SettingItem> dictionary = new SettingsHolder(value);
                if (dictionary.TryGetValue(LocalizedStrings.EnabledName(), out var value2))
                {
                    // The value is cast directly, unlike the color items below, which are
                    // type-checked first.
                    Enabled = (bool)value2.Value;
                }
                if (dictionary.TryGetValue(LocalizedStrings.ShowLabelsName(), out value2))
                {
                    ShowLabels = (bool)value2.Value;
                }
                // The type pattern skips an item that has this name but a different item type.
                // Assigning through the color property rebuilds the brush only if the color
                // differs.
                if (dictionary.TryGetValue(LocalizedStrings.DefaultColorName(), out value2) && value2 is SettingItemColor settingItemColor)
                {
                    DefaultColor = (Color)settingItemColor.Value;
                }
                if (dictionary.TryGetValue(LocalizedStrings.ClusterVolumeName(), out value2) && value2 is SettingItemColor settingItemColor2)
                {
                    ClusterVolumeColor = (Color)settingItemColor2.Value;
                    ShowClusterVolume = settingItemColor2.Checked;
                }
                if (dictionary.TryGetValue(LocalizedStrings.ClusterDeltaName(), out value2) && value2 is SettingItemPairColor settingItemPairColor)
                {
                    // Color1 is the positive color and Color2 the negative, in the order the
                    // getter builds the pair.
                    PairColor pairColor = (PairColor)settingItemPairColor.Value;
                    ClusterDeltaPositiveColor = pairColor.Color1;
                    ClusterDeltaNegativeColor = pairColor.Color2;
                    ShowClusterDelta = settingItemPairColor.Checked;
                }
                if (dictionary.TryGetValue(LocalizedStrings.HighLowRatioName(), out value2) && value2 is SettingItemColor settingItemColor3)
                {
                    ClusterHLRatioColor = (Color)settingItemColor3.Value;
                    ShowHighLowRatio = settingItemColor3.Checked;
                }
                if (dictionary.TryGetValue(LocalizedStrings.DeltaChangeName(), out value2) && value2 is SettingItemPairColor settingItemPairColor2)
                {
                    PairColor pairColor2 = (PairColor)settingItemPairColor2.Value;
                    ClusterDeltaСhangePositiveColor = pairColor2.Color1;
                    ClusterDeltaСhangeNegativeColor = pairColor2.Color2;
                    ShowDeltaChange = settingItemPairColor2.Checked;
                }
                if (dictionary.TryGetValue(LocalizedStrings.DeltaDivergenceName(), out value2) && value2 is SettingItemPairColor settingItemPairColor3)
                {
                    PairColor pairColor3 = (PairColor)settingItemPairColor3.Value;
                    ClusterDeltaDivergencePositiveColor = pairColor3.Color1;
                    ClusterDeltaDivergenceNegativeColor = pairColor3.Color2;
                    ShowDeltaDivergence = settingItemPairColor3.Checked;
                }
                // The null-conditional and the pattern skip an item whose value is null or not a
                // SelectItem. The integer inside is then cast straight to the enum.
                if (dictionary.TryGetValue(LocalizedStrings.DeltaDivergenceFilterName(), out value2) && value2?.Value is SelectItem selectItem)
                {
                    DeltaDivergenceFilter = (DeltaDivergenceFilterType)selectItem.Value;
                }
                if (dictionary.TryGetValue(LocalizedStrings.BarsCountName(), out value2))
                {
                    HighLowDeltaDivergenceBarsCount = (int)value2.Value;
                }
                if (dictionary.TryGetValue(LocalizedStrings.FontName(), out value2))
                {
                    // Writes the chosen font into the existing wrapper, because the Font setter is
                    // private and the same ScalableFont object stays in use.
                    Font.RawFont = (Font)value2.Value;
                }
                if (dictionary.TryGetValue(LocalizedStrings.UseScalingFontName(), out value2))
                {
                    UseScalingFont = (bool)value2.Value;
                }
            }
        }

        /// <summary>
        /// Builds a visibility relation. Each given name becomes a key with no value list, naming
        /// the items the dependent item depends on, and the handler sets Visible from isVisible.
        /// The handler returns true only when visibility actually flipped, for example from hidden
        /// to shown. It returns false when visibility stayed the same or when isVisible threw; in
        /// that case the exception is logged rather than passed to the caller.
        /// </summary>
        private SettingItemRelation CreateRelation(Func<bool> isVisible, params string[] settingItemsNames)
        {
            Dictionary<string, IEnumerable<object>> dictionary = new Dictionary<string, IEnumerable<object>>();
            foreach (string key in settingItemsNames)
            {
                dictionary.Add(key, null);
            }
            return new SettingItemRelation(dictionary, delegate (SettingItemRelationParameters a)
            {
                // Starts false, so a thrown exception reports no change.
                bool result = false;
                try
                {
                    // Reads this box's current properties, not the values pending in the dialog
                    // items.
                    bool flag = isVisible();
                    result = a.DependentItem.Visible != flag;
                    a.DependentItem.Visible = flag;
                    // Update runs whenever the item ends up visible, whether it was just shown or
                    // already shown. Hidden items are left as they are.
                    if (flag)
                    {
                        a.DependentItem.Update();
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
                return result;
            });
        }

        /// <summary>
        /// Overwrites all nine colors with theme colors, including any picked in the settings:
        /// primary text for the default, volume and high/low ratio colors, buy for each positive
        /// color and sell for each negative one. Each assignment goes through its color property,
        /// so only colors that change get new brushes.
        /// </summary>
        public void OnThemeChanged()
        {
            DefaultColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            ClusterVolumeColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            ClusterDeltaPositiveColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            ClusterDeltaNegativeColor = Application.Instance.Themes.SelectedTheme.SellColor;
            ClusterDeltaСhangePositiveColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            ClusterDeltaСhangeNegativeColor = Application.Instance.Themes.SelectedTheme.SellColor;
            ClusterHLRatioColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            ClusterDeltaDivergencePositiveColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            ClusterDeltaDivergenceNegativeColor = Application.Instance.Themes.SelectedTheme.SellColor;
        }

        /// <summary>
        /// Disposes the current brushes, and the null-conditional skips any brush that was never
        /// created.
        /// </summary>
        public void Dispose()
        {
            ClusterDefaultBrush?.Dispose();
            ClusterVolumeBrush?.Dispose();
            ClusterDeltaPositiveBrush?.Dispose();
            ClusterDeltaNegativeBrush?.Dispose();
            ClusterHLRatioBrush?.Dispose();
            ClusterDeltaСhangePositiveBrush?.Dispose();
            ClusterDeltaСhangeNegativeBrush?.Dispose();
            ClusterDeltaDivergencePositiveBrush?.Dispose();
            ClusterDeltaDivergenceNegativeBrush?.Dispose();
        }

        /// <summary>
        /// True only when the box is enabled and the divergence row is checked, which is when the
        /// filter selector is shown.
        /// </summary>
        private bool IsDeltaDivergenceFilterVisible()
        {
            return Enabled && ShowDeltaDivergence;
        }

        /// <summary>
        /// Adds the HighLowBars filter to the check above, because the bar count matters only for
        /// that filter. With Simple selected it returns false even when the box is enabled and
        /// divergence is checked.
        /// </summary>
        private bool IsBarsCountVisible()
        {
            return Enabled && ShowDeltaDivergence && DeltaDivergenceFilter == DeltaDivergenceFilterType.HighLowBars;
        }
    }
}
