/*
 * Presents one clock's properties as a single named group of setting items and writes edited or
 * saved items back onto that clock. The Settings getter builds a new list on each call. It always
 * includes clock style, time format, sort index and row index as hidden items, so they make the
 * round trip without being shown. The setter looks up the group by the same name, copies each item
 * it finds onto the clock, and then raises ClockSettingsChanged so listeners can redraw. The list
 * of time zones offered for selection is built once, in the constructor, from the system time
 * zones.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace GlobalTimesPanel
{
    /// <summary>
    /// Manageable settings for the clock panel
    /// </summary>
    class ClockSettingsManager : ICustomizable
    {
        /// <summary>
        /// The getter uses this name as the group title and the setter uses it as the lookup key,
        /// so both must stay in step for saved settings to be read back.
        /// </summary>
        public const string SETTINGS_GROUP_CLOCK = "Clock settings";

        /// <summary>
        /// Raised at the end of every setter call with a non-null list, including when the clock
        /// group was not found and nothing changed.
        /// </summary>
        public event Action<ClockSettingsManager> ClockSettingsChanged;

        public string Title { get { return SETTINGS_GROUP_CLOCK; } }
        public Clock Clock { get { return this.clock; } }

        public IList<SettingItem> Settings
        {
            get
            {
                var groupSettings = new List<SettingItem>();
                var settings = new List<SettingItem>();
                // Label items go in separator group 0 and value items in group 1, which keeps the
                // two sets apart in the settings view.
                var separatorGroup = new SettingItemSeparatorGroup("", 0);

                // The enum values are stored as their names and turned back into enums with
                // Enum.Parse in the setter.
                settings.Add(new SettingItemString("ClockStyleType", this.clock.Type.ToString(), 0) { VisibilityMode = VisibilityMode.NeverVisible });
                settings.Add(new SettingItemString("TimeFormat", this.clock.TimeFormat.ToString(), 0) { VisibilityMode = VisibilityMode.NeverVisible });
                settings.Add(new SettingItemInteger("SortIndex", this.clock.SortIndex, 0) { VisibilityMode = VisibilityMode.NeverVisible });
                settings.Add(new SettingItemInteger("RowIndex", this.clock.RowIndex, 0) { VisibilityMode = VisibilityMode.NeverVisible });
                // The current zone is offered as a SelectItem that pairs its display name with its
                // Id, and the setter matches on that Id.
                settings.Add(new SettingItemSelectorLocalized("Timezone", new SelectItem(this.clock.TimeZoneInfo.DisplayName, this.clock.TimeZoneInfo.Id), this.timezones)
                {
                    Text = loc._("Timezone"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemString("ClockName", this.clock.Name, 0)
                {
                    Text = loc._("Clock name"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemColor("LabelColor", this.clock.LabelColor)
                {
                    Text = loc._("Label color"),
                    ColorText = loc._("Text"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemAlignment("LabelAlignment", this.clock.LabelAlignment)
                {
                    Text = loc._("Label alignment"),
                    SeparatorGroup = separatorGroup
                });
                settings.Add(new SettingItemFont("LabelStyle", this.clock.LabelFont)
                {
                    Text = loc._("Label style"),
                    SeparatorGroup = separatorGroup
                });
                var separatorGroup2 = new SettingItemSeparatorGroup("", 1);

                settings.Add(new SettingItemColor("ValueColor", this.clock.ValueColor)
                {
                    Text = loc._("Value color"),
                    ColorText = loc._("Text"),
                    SeparatorGroup = separatorGroup2
                });

                // For an analog clock, value alignment and value style are hidden, while value
                // color stays visible for every clock style.
                var mode = VisibilityMode.AlwaysVisible;
                if (this.clock.Type == ClockStyleType.Analog)
                {
                    mode = VisibilityMode.NeverVisible;
                }
                settings.Add(new SettingItemAlignment("ValueAlignment", this.clock.ValueAlignment)
                {
                    Text = loc._("Value alignment"),
                    SeparatorGroup = separatorGroup2,
                    VisibilityMode = mode
                });
                settings.Add(new SettingItemFont("ValueStyle", this.clock.ValueFont)
                {
                    Text = loc._("Value style"),
                    SeparatorGroup = separatorGroup2,
                    VisibilityMode = mode
                });

                groupSettings.Add(new SettingItemGroup(SETTINGS_GROUP_CLOCK, settings));

                return groupSettings;
            }
            set
            {
                // A null list leaves the clock unchanged and raises no event.
                if (value == null)
                    return;

                var settings = new SettingsHolder(value);
                SettingItem settingItem;
                // Each key is optional, so a partial list changes only the properties it contains.
                if (settings.TryGetValue(SETTINGS_GROUP_CLOCK, out var group))
                {
                    var settingsClock = new SettingsHolder(group.Value as IList<SettingItem>);

                    if (settingsClock.TryGetValue("RowIndex", out settingItem))
                    {
                        // Direct casts throw InvalidCastException if a stored value has another
                        // type, and nothing after that point is applied.
                        this.clock.RowIndex = (int)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("SortIndex", out settingItem))
                    {
                        this.clock.SortIndex = (int)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("Timezone", out settingItem))
                    {
                        // Two forms are accepted: a SelectItem is matched by zone Id, and a plain
                        // string is matched by display name. If neither matches a zone on this
                        // machine, the clock falls back to TimeZoneInfo.Utc.
                        if (settingItem.Value is SelectItem timeZoneSelect)
                        {
                            var timeZoneId = timeZoneSelect?.Value as string;
                            this.clock.TimeZoneInfo = TimeZoneInfo.GetSystemTimeZones().FirstOrDefault(s => s.Id == timeZoneId) ?? TimeZoneInfo.Utc;
                        }
                        else
                        {
                            var localTimezone = settingItem.Value as string;
                            this.clock.TimeZoneInfo = TimeZoneInfo.GetSystemTimeZones().FirstOrDefault(s => s.DisplayName == localTimezone) ?? TimeZoneInfo.Utc;
                        }
                    }
                    if (settingsClock.TryGetValue("ClockName", out settingItem))
                    {
                        this.clock.Name = settingItem.Value as string;
                    }
                    if (settingsClock.TryGetValue("LabelColor", out settingItem))
                    {
                        this.clock.LabelColor = (Color)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("LabelAlignment", out settingItem))
                    {
                        this.clock.LabelAlignment = (NativeAlignment)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("LabelStyle", out settingItem))
                    {
                        this.clock.LabelFont = settingItem.Value as Font;
                    }
                    if (settingsClock.TryGetValue("ValueColor", out settingItem))
                    {
                        this.clock.ValueColor = (Color)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("ValueAlignment", out settingItem))
                    {
                        this.clock.ValueAlignment = (NativeAlignment)settingItem.Value;
                    }
                    if (settingsClock.TryGetValue("ValueStyle", out settingItem))
                    {
                        this.clock.ValueFont = settingItem.Value as Font;
                    }
                    // Enum.Parse is case-sensitive and throws on a null string or an unknown name.
                    if (settingsClock.TryGetValue("ClockStyleType", out settingItem))
                    {
                        var t = settingItem.Value as string;
                        this.clock.Type = (ClockStyleType)Enum.Parse(typeof(ClockStyleType), t);
                    }
                    if (settingsClock.TryGetValue("TimeFormat", out settingItem))
                    {
                        var t = settingItem.Value as string;
                        this.clock.TimeFormat = (TimeFormat)Enum.Parse(typeof(TimeFormat), t);
                    }
                }
                ClockSettingsChanged?.Invoke(this);
            }
        }

        /// <summary>
        /// The list is built once per manager and reused by every Settings getter call as the
        /// selector's choices.
        /// </summary>
        private readonly List<SelectItem> timezones;
        private readonly Clock clock;

        public ClockSettingsManager(Clock clock)
        {
            this.clock = clock;
            this.timezones = TimeZoneInfo.GetSystemTimeZones().Select(s => new SelectItem(s.DisplayName, s.Id)).ToList();
        }
    }
}
