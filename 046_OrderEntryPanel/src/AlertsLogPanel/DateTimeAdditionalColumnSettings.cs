/*
 * Builds a list of date/time format choices from the core's culture and exposes the current one as
 * a single selectable setting. The constructor picks the default without raising
 * DateTimeFormatChanged. Assigning through the Settings setter updates CurrentDateTimeFormat,
 * which raises the event for subscribers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using TradingPlatform.BusinessLayer;

namespace AlertsLogPanel
{
    internal class DateTimeAdditionalColumnSettings : ICustomizable
    {
        private string currentTimeFormat;
        private List<SelectItem> timeFormats;

        public string CurrentDateTimeFormat
        {
            get => this.currentTimeFormat;
            private set
            {
                this.currentTimeFormat = value;
                this.DateTimeFormatChanged?.Invoke();
            }
        }

        public event Action DateTimeFormatChanged;

        public DateTimeAdditionalColumnSettings()
        {
            this.timeFormats = this.GetTimeFormats();
            // The default is the second entry, the standard "G" format. It is written straight to
            // the field, so no change event fires during construction.
            this.currentTimeFormat = this.timeFormats[1].Value as string;
        }

        private List<SelectItem> GetTimeFormats()
        {
            string dateFormat = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortDatePattern;
            string shortTimePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortTimePattern;
            string longTimePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern;
            // Inserts milliseconds after the seconds. For example, "h:mm:ss tt" becomes
            // "h:mm:ss:fff tt".
            string longTimePatternMs = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern.Replace("ss", "ss:fff");

            // Each item's first argument is the display text, with single quotes (literal-text
            // markers in .NET patterns) removed. The second is the format string actually used.
            // "G" and "g" are the standard general long-time and short-time formats.
            var result = new List<SelectItem>()
            {
                new(dateFormat.Replace("'", string.Empty) + " " + longTimePatternMs, dateFormat + " " + longTimePatternMs),
                new(dateFormat.Replace("'", string.Empty) + " " + longTimePattern, "G"),
                new(dateFormat.Replace("'", string.Empty) + " " + shortTimePattern, "g"),
                new(longTimePatternMs.Replace("'", string.Empty), longTimePatternMs),
                new(longTimePattern, longTimePattern),
                new(shortTimePattern, shortTimePattern),
                new(dateFormat.Replace("'", string.Empty), dateFormat),
            };

            return result;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // The list is rebuilt on every read, so it reflects the current culture's
                // patterns.
                this.timeFormats = this.GetTimeFormats();

                var result = new List<SettingItem>();

                var settingsGroupStyle = new SettingItemSeparatorGroup(string.Empty, 50);

                // If the stored format matches none of the rebuilt items, the selector falls back
                // to the first entry, the one with milliseconds.
                result.Add(new SettingItemSelectorLocalized("Date/Time format", this.timeFormats.GetItemByValue(this.currentTimeFormat) ?? this.timeFormats.First(), this.timeFormats)
                {
                    SeparatorGroup = settingsGroupStyle,
                });

                return result;
            }
            set
            {
                var h = new SettingsHolder(value);
                // The event is raised on every apply, even when the chosen format equals the
                // current one.
                if (h.TryGetValue("Date/Time format", out var formatTimeSettingItem))
                    this.CurrentDateTimeFormat = (formatTimeSettingItem.Value as SelectItem).Value as string;
            }
        }
    }
}
