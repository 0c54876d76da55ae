/*
 * Holds the appearance options of a chart's time scale and converts them to and from the settings
 * dialog's item tree. The constructor builds seven separator objects and keeps them in one list.
 * That list drives the theme refresh, the separators group of the Settings getter and the
 * hand-back in its setter. The getter emits a general group (font, colors, day-of-week flag, date
 * format, grid line) and a separators group. The setter reads the same names back, and
 * DateFormatPattern turns the chosen date format into a pattern derived from the current culture's
 * short date pattern.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using Color = System.Drawing.Color;
using Font = System.Drawing.Font;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartTimeScaleRendererSettings : ChartBaseScaleRendererSettings
    {
        #region Separators

        public ChartTimeScaleSeparatorSettings YearSeparatorSettings;
        public ChartTimeScaleSeparatorSettings MonthSeparatorSettings;
        public ChartTimeScaleSeparatorSettings WeekSeparatorSettings;
        public ChartTimeScaleSeparatorSettings DaySeparatorSettings;
        public ChartTimeScaleSeparatorSettings HourSeparatorSettings;
        public ChartTimeScaleSeparatorSettings MinuteSeparatorSettings;
        public ChartTimeScaleSeparatorSettings SessionSeparatorSettings;

        private List<ChartTimeScaleSeparatorSettings> _allSeparatorsSettings;

        /// <summary>
        /// Selects which of three patterns GetDateFormatPattern returns; the mapping from value to
        /// pattern is in that method's switch, not in these names.
        /// </summary>
        private enum DateFormat
        {
            DateWithoutTheDayOfWeek,
            Platform,
            Local,
        }

        /// <summary>
        /// Starts as DateWithoutTheDayOfWeek in the constructor and changes only when the Settings
        /// setter receives a date format selection.
        /// </summary>
        private DateFormat _dateFormat;

        private bool _showTheDayOfWeek;
        /// <summary>
        /// Read-only to callers; within this class only the Settings setter assigns it, so the
        /// dialog is the way it changes.
        /// </summary>
        public bool ShowTheDayOfWeek
        {
            get
            {
                return _showTheDayOfWeek;
            }
            private set
            {
                _showTheDayOfWeek = value;
            }
        }

        /// <summary>
        /// Recomputed on every read, so a change of the culture in Core.Instance.TimeUtils is
        /// picked up without rebuilding these settings.
        /// </summary>
        public string DateFormatPattern
        {
            get
            {
                return GetDateFormatPattern(_dateFormat);
            }
        }
        #endregion

        /// <summary>
        /// Taken from the theme selected when the object is created; afterwards it changes only in
        /// ThemeChanged while Utils.ResetLayouts is set.
        /// </summary>
        public Color textSeparatoeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

        /// <summary>
        /// Year, month, week and session lines start visible; day, hour and minute start hidden.
        /// Each label is the first character of the localized name, and sort indices 10 to 70 order
        /// the seven groups inside the separators section.
        /// </summary>
        public ChartTimeScaleRendererSettings()
        {
            _dateFormat = DateFormat.DateWithoutTheDayOfWeek;

            YearSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.YearSeparatorSettings)[0].ToString(),
                Visibility = true,
                SettingsKey = StringId.YearSeparatorSettings,
                SettinsGroupSortIndex = 10
            };
            MonthSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.MonthSeparatorSettings)[0].ToString(),
                Visibility = true,
                SettingsKey = StringId.MonthSeparatorSettings,
                SettinsGroupSortIndex = 20
            };
            WeekSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                Visibility = true,
                LabelText = loc._(StringId.WeekSeparatorSettings)[0].ToString(),
                SettingsKey = StringId.WeekSeparatorSettings,
                SettinsGroupSortIndex = 30
            };
            DaySeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.DaySeparatorSettings)[0].ToString(),
                Visibility = false,
                SettingsKey = StringId.DaySeparatorSettings,
                SettinsGroupSortIndex = 40
            };
            HourSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.HourSeparatorSettings)[0].ToString(),
                Visibility = false,
                SettingsKey = StringId.HourSeparatorSettings,
                SettinsGroupSortIndex = 50
            };
            MinuteSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.MinuteSeparatorSettings)[0].ToString(),
                Visibility = false,
                SettingsKey = StringId.MinuteSeparatorSettings,
                SettinsGroupSortIndex = 60
            };
            SessionSeparatorSettings = new ChartTimeScaleSeparatorSettings
            {
                LabelText = loc._(StringId.SessionSeparatorSettings)[0].ToString(),
                Visibility = true,
                SettingsKey = StringId.SessionSeparatorSettings,
                SettinsGroupSortIndex = 70
            };

            // The order here fixes the order of the separators' items in the Settings getter and
            // the order in which ThemeChanged refreshes them.
            _allSeparatorsSettings = [
                YearSeparatorSettings,
                MonthSeparatorSettings,
                WeekSeparatorSettings,
                DaySeparatorSettings,
                HourSeparatorSettings,
                MinuteSeparatorSettings,
                SessionSeparatorSettings
            ];
        }

        /// <summary>
        /// The base class handles its part first. Scale colors and separator line colors are
        /// overwritten with theme colors only when Utils.ResetLayouts is true; otherwise the user's
        /// colors survive a theme switch.
        /// </summary>
        public override void ThemeChanged(bool applyToTable)
        {
            base.ThemeChanged(applyToTable);

            if (Utils.ResetLayouts)
            {
                ScaleAxisColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
                ScaleBackColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                ScaleTextColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
                ScaleGridColor = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
                textSeparatoeColor = Application.Instance.Themes.SelectedTheme.ActiveTextColor;

                // OnThemeChanged resets only each separator's line color, which also rebuilds its
                // pen; label colors, widths and styles keep their values.
                _allSeparatorsSettings.ForEach(x => x.OnThemeChanged());
            }
        }

        /// <summary>
        /// The getter builds a fresh tree from the current fields on each read; the setter copies
        /// values back from a tree of the same shape.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                var generalSettings = new List<SettingItem>();

                // Sort index 10 puts font and colors before the date group (20) and the grid line
                // group (30).
                var layoutGroup = new SettingItemSeparatorGroup(string.Empty, 10);

                // No font item is offered while ScaleFont is null, so the setter then finds no
                // SettingsFont entry and keeps the font as it is.
                if (ScaleFont != null)
                {
                    generalSettings.Add(new SettingItemFont(StringId.SettingsFont, ScaleFont)
                    {
                        Text = loc._(StringId.Font),
                        SeparatorGroup = layoutGroup
                    });
                }

                generalSettings.Add(new SettingItemColor(StringId.SettingsTextColor, ScaleTextColor)
                {
                    Text = loc._(StringId.TextColor),
                    SeparatorGroup = layoutGroup
                });
                generalSettings.Add(new SettingItemColor(StringId.SettingsAxisColor, ScaleAxisColor)
                {
                    Text = loc._(StringId.AxisColor),
                    SeparatorGroup = layoutGroup
                });
                generalSettings.Add(new SettingItemColor(StringId.SettingsBackColor, ScaleBackColor)
                {
                    Text = loc._(StringId.BackColor),
                    SeparatorGroup = layoutGroup
                });

                var dateGroup = new SettingItemSeparatorGroup(string.Empty, 20);

                generalSettings.Add(new SettingItemBoolean(StringId.SettingsShowTheDayOfWeek, ShowTheDayOfWeek)
                {
                    Text = loc._(StringId.ShowTheDayOfWeek),
                    SeparatorGroup = dateGroup
                });

                // Day 27 is larger than any month number, so in each sample the day field can be
                // told apart from the month field.
                DateTime date = new DateTime(DateTime.Now.Year, 1, 27);

                // Each option shows 27 January of the current year formatted with that pattern and
                // carries the enum value as its payload, which the setter casts back.
                var dateFormatSelectItems = new List<SelectItem>
                {
                    new(date.ToString(GetDateFormatPattern(DateFormat.DateWithoutTheDayOfWeek), Core.Instance.TimeUtils.CultureInfo), DateFormat.DateWithoutTheDayOfWeek),
                    new(date.ToString(GetDateFormatPattern(DateFormat.Local), Core.Instance.TimeUtils.CultureInfo), DateFormat.Local),
                    new(date.ToString(GetDateFormatPattern(DateFormat.Platform), Core.Instance.TimeUtils.CultureInfo), DateFormat.Platform)
                };
                // GetItemByValue picks the entry whose payload equals the current _dateFormat as
                // the preselected choice.
                generalSettings.Add(new SettingItemSelectorLocalized(StringId.SettingsDateFormatPattern, dateFormatSelectItems.GetItemByValue(_dateFormat), dateFormatSelectItems)
                {
                    Text = loc._(StringId.DateFormat),
                    SeparatorGroup = dateGroup,
                });

                layoutGroup = new SettingItemSeparatorGroup(loc._(StringId.GridLine), 30);
                // Grid width, color, style and visibility are edited as one line-options item; the
                // setter splits them back into the four Scale fields.
                generalSettings.Add(new SettingItemLineOptions(StringId.SettingsGridLineOptions, new BusinessLayer.LineOptions
                {
                    Color = ScaleGridColor,
                    LineStyle = ScaleGridStyle,
                    Width = ScaleGridWidth,
                    Enabled = ScaleGridVisibility,
                }, 10)
                {
                    SeparatorGroup = new SettingItemSeparatorGroup(loc._(StringId.Layout), 30),
                    Text = loc._(StringId.GridLineOptions)
                });

                // Each separator contributes its own visibility, line and label items, named with
                // its SettingsKey, flattened here into one list.
                var separatorsSettings = new List<SettingItem>();
                foreach (var x in _allSeparatorsSettings)
                {
                    separatorsSettings.AddRange(x.Settings);
                }

                // Both top-level groups use sort index 300; their names are the ones the setter
                // looks up.
                return new List<SettingItem>
                {
                    new SettingItemGroup(StringId.TimeScaleGroupGeneral, generalSettings, 300)
                    {
                        Text = loc._(StringId.TimeScaleGroupGeneral)
                    },
                    new SettingItemGroup(StringId.TimeScaleGroupSeparators, separatorsSettings, 300)
                    {
                        Text = loc._(StringId.TimeScaleGroupSeparators)
                    }
                };
            }
            set
            {
                // Lookups are by setting name; a missing group or item leaves the matching field
                // unchanged.
                var settingsCollection = new SettingsHolder(value);

                if (settingsCollection.TryGetValue(StringId.TimeScaleGroupGeneral, out var gr))
                {
                    var GeneralSettings = new SettingsHolder(gr.Value as List<SettingItem>);

                    if (GeneralSettings.TryGetValue(StringId.SettingsBackColor, out var item))
                    {
                        ScaleBackColor = (Color)item.Value;
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsAxisColor, out item))
                    {
                        ScaleAxisColor = (Color)item.Value;
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsTextColor, out item))
                    {
                        ScaleTextColor = (Color)item.Value;
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsFont, out item))
                    {
                        // The font replaces ScaleFont only when the value really is a Font,
                        // whereas the color values are cast directly.
                        if (item.Value is Font font)
                            ScaleFont = font;
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsGridLineOptions, out item))
                    {
                        var lineOptions = item.Value as BusinessLayer.LineOptions;
                        ScaleGridWidth = lineOptions.Width;
                        ScaleGridColor = lineOptions.Color;
                        ScaleGridStyle = lineOptions.LineStyle;
                        ScaleGridVisibility = lineOptions.Enabled;
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsDateFormatPattern, out item))
                    {
                        var selectItem = item.Value as SelectItem;
                        // The selection's payload is the DateFormat value stored in the getter's
                        // select items.
                        _dateFormat = (DateFormat)(selectItem.Value);
                    }
                    if (GeneralSettings.TryGetValue(StringId.SettingsShowTheDayOfWeek, out item))
                    {
                        ShowTheDayOfWeek = (bool)item.Value;
                    }
                }

                // The whole separators list is handed to every separator; each one's setter picks
                // only the items named with its own SettingsKey, so one list serves all seven.
                if (settingsCollection.TryGetValue(StringId.TimeScaleGroupSeparators, out var gr2))
                {
                    foreach (var x in _allSeparatorsSettings)
                    {
                        x.Settings = gr2.Value as List<SettingItem>;
                    }
                }
            }
        }

        /// <summary>
        /// Builds three candidates from the culture's short date pattern: the full pattern, the
        /// pattern with every match of the day-of-week regex removed, and one of two fixed patterns
        /// chosen by whether the stripped pattern contains
        /// StringId.ShortDatePatternWithoutTheDayOfWeek.
        /// </summary>
        static string GetDateFormatPattern(DateFormat dateFormat)
        {
            string shortDatePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern;
            string shortDateWithoutTheDayOfWeek = System.Text.RegularExpressions.Regex.Replace(shortDatePattern, StringId.TheDayOfWeekFormatPattern, StringId.EmpryString);
            string localPattern = shortDateWithoutTheDayOfWeek.Contains(StringId.ShortDatePatternWithoutTheDayOfWeek) ? StringId.ShortDatePatternWithoutTheDayOfWeek : StringId.ShortDateWithoutTheDayOfWeek;

            // DateWithoutTheDayOfWeek maps to the fixed pattern, Platform to the stripped culture
            // pattern and Local to the full one; any other value, such as an out-of-range number
            // cast at the setter, falls back to the full pattern.
            return dateFormat switch
            {
                DateFormat.DateWithoutTheDayOfWeek => localPattern,
                DateFormat.Platform => shortDateWithoutTheDayOfWeek,
                DateFormat.Local => shortDatePattern,
                _ => shortDatePattern,
            };
        }
    }
}
