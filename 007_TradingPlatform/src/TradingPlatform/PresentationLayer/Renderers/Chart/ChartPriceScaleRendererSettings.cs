/*
 * Supplies the price-scale section of the chart settings and applies edited values back to these
 * renderer settings. The Settings getter puts the grid line options, font, text alignment and
 * three colors into one list and wraps it in a single SettingItemGroup. The setter finds that
 * group by the same key and copies back each entry it contains. A write-only style property goes
 * through Utils.ProcessPen, so the highlight pen is rebuilt whenever its style is assigned.
 * ThemeChanged takes the scale and grid colors from the selected theme, but only when
 * Utils.ResetLayouts is set.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    public class ChartPriceScaleRendererSettings : ChartNumberScaleRendererSettings
    {
        /// <summary>
        /// Defaults to off and changes only when the Settings setter receives the matching key.
        /// </summary>
        private bool useCustomYMarkings;
        /// <summary>
        /// Defaults to 1 and is replaced only when the Settings setter receives the matching key;
        /// that value is cast directly to double.
        /// </summary>
        private double customYMarkingValue = 1d;

        public bool UseCustomYMarkings
        {
            get
            {
                return useCustomYMarkings;
            }
            private set
            {
                useCustomYMarkings = value;
            }
        }

        public double CustomYMarkingValue
        {
            get
            {
                return customYMarkingValue;
            }
            private set
            {
                customYMarkingValue = value;
            }
        }

        /// <summary>
        /// Write-only: each assignment passes the current gridPriceHLPen and the new style to
        /// Utils.ProcessPen and keeps the pen it returns, so the style is held only inside the pen.
        /// </summary>
        private LineStyle GridPriceHighlightStyle
        {
            set 
            {
                gridPriceHLPen = Utils.ProcessPen(gridPriceHLPen, value);
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The grid item gets a separator group of its own, while the scale text and color
                // items share the group created further down.
                SettingItemSeparatorGroup settingItemSeparatorGroup = new SettingItemSeparatorGroup(loc.@_(g.qf.냬냖(), null, g.qf.냡냔()), 30);
                List<SettingItem> list = new List<SettingItem>();
                // list2 and the later list3 both refer to this same list, so the grid item and
                // every scale item end up in one collection.
                List<SettingItem> list2 = list;
                SettingItemLineOptions settingItem = new SettingItemLineOptions(g.qf.냡냦(), new BusinessLayer.LineOptions
                {
                    Color = this.ScaleGridColor,
                    LineStyle = this.ScaleGridStyle,
                    Width = this.ScaleGridWidth,
                    Enabled = this.ScaleGridVisibility
                }, 0)
                {
                    SeparatorGroup = settingItemSeparatorGroup,
                    Text = loc.@_(g.qf.냡냳(), null, g.qf.냡냔())
                };
                list2.Add(settingItem);
                List<SettingItem> list3 = list;
                settingItemSeparatorGroup = new SettingItemSeparatorGroup(loc.@_(g.qf.냡넋(), null, g.qf.냡냔()), 10)
                {
                    DefaultExpandedState = true
                };
                // The font item is added only when a font is set, but the setter applies the font
                // key whenever it is present.
                if (this.PriceScaleFont != null)
                {
                    list3.Add(new SettingItemFont(g.qf.냡냍(), this.PriceScaleFont, 0)
                    {
                        Text = loc.@_(g.qf.낒냵(), null, g.qf.냡냔()),
                        SeparatorGroup = settingItemSeparatorGroup
                    });
                }
                list3.Add(new SettingItemAlignment(g.qf.냡냉(), this.ScaleTextAlignment, 1)
                {
                    Text = loc.@_(g.qf.낭낸(), null, g.qf.냡냔()),
                    SeparatorGroup = settingItemSeparatorGroup
                });
                list3.Add(new SettingItemColor(g.qf.냡냰(), this.ScaleTextColor, 2)
                {
                    Text = loc.@_(g.qf.냶냯(), null, g.qf.냡냔()),
                    SeparatorGroup = settingItemSeparatorGroup
                });
                list3.Add(new SettingItemColor(g.qf.냡넆(), this.ScaleAxisColor, 3)
                {
                    Text = loc.@_(g.qf.냬낙(), null, g.qf.냡냔()),
                    SeparatorGroup = settingItemSeparatorGroup
                });
                list3.Add(new SettingItemColor(g.qf.냡냨(), this.ScaleBackColor, 4)
                {
                    Text = loc.@_(g.qf.냬냕(), null, g.qf.냡냔()),
                    SeparatorGroup = settingItemSeparatorGroup
                });
                // The whole list is wrapped in one group item, and the setter looks that group up
                // by the same key, so the two keys must match.
                return new List<SettingItem>
                {
                    new SettingItemGroup(g.qf.냡냺(), list3, 0)
                };
            }
            set
            {
                // Entries are found by key, so their order does not matter. Any absent entry
                // leaves its current value unchanged, and nothing changes if the outer group is
                // missing.
                SettingsHolder settingsHolder = new SettingsHolder(value);
                SettingItem val;
                if (settingsHolder.TryGetValue(g.qf.냡냺(), out val))
                {
                    Dictionary<string, SettingItem> dictionary = new SettingsHolder((IList<SettingItem>)val.Value);
                    // The pattern match skips a grid entry whose value is not LineOptions; the
                    // later entries are cast directly and throw InvalidCastException on a value of
                    // the wrong type.
                    if (dictionary.TryGetValue(g.qf.냡냦(), out val) && val.Value is BusinessLayer.LineOptions lineOptions)
                    {
                        this.ScaleGridWidth = lineOptions.Width;
                        this.ScaleGridColor = lineOptions.Color;
                        this.ScaleGridStyle = lineOptions.LineStyle;
                        this.ScaleGridVisibility = lineOptions.Enabled;
                    }
                    if (dictionary.TryGetValue(g.qf.냡낳(), out val))
                    {
                        this.UseCustomYMarkings = (bool)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡냈(), out val))
                    {
                        this.CustomYMarkingValue = (double)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡낛(), out val))
                    {
                        BusinessLayer.LineOptions lineOptions2 = (BusinessLayer.LineOptions)val.Value;
                        this.GridPriceHLColor = lineOptions2.Color;
                        this.GridPriceHighlightStyle = lineOptions2.LineStyle;
                        this.GridPriceHLWidth = lineOptions2.Width;
                    }
                    if (dictionary.TryGetValue(g.qf.냡냍(), out val))
                    {
                        this.PriceScaleFont = (Font)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡냉(), out val))
                    {
                        this.ScaleTextAlignment = (NativeAlignment)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡냰(), out val))
                    {
                        this.ScaleTextColor = (Color)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡넆(), out val))
                    {
                        this.ScaleAxisColor = (Color)val.Value;
                    }
                    if (dictionary.TryGetValue(g.qf.냡냨(), out val))
                    {
                        this.ScaleBackColor = (Color)val.Value;
                    }
                }
            }
        }

        /// <summary>
        /// Assigning the style here runs Utils.ProcessPen once in the constructor, so
        /// gridPriceHLPen is processed as soon as the object exists.
        /// </summary>
        public ChartPriceScaleRendererSettings()
        {
            GridPriceHighlightStyle = (LineStyle)0;
        }

        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);
            // Without the layout-reset flag only the base class reacts, so the current scale
            // colors survive a theme switch.
            if (!Utils.ResetLayouts)
            {
                return;
            }
            // The axis, grid and price-highlight colors all take the theme's middle back color,
            // while the background and text take the theme's secondary colors.
            ScaleAxisColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
            ScaleBackColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            ScaleTextColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
            ScaleGridColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
            GridPriceHLColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        }
    }
}
