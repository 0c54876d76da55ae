/*
 * Lets a user pick the time format for a table column from three patterns built from the current
 * culture, and raises TimeFormatChanged when a choice is applied. The Settings getter builds a new
 * selector on each read and preselects the item whose value equals CurrentTimeFormat, or else the
 * first item. The setter reads the same key back and assigns the chosen pattern. The format starts
 * as the culture's long time pattern.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Table
{
    public class TimeAdditionalColumnSettings : ICustomizable
    {
        public event Action TimeFormatChanged;

        private string currentTimeFormat;

        /// <summary>
        /// The private setter raises the event on every assignment, even when the value is
        /// unchanged; the constructor writes the field directly, so creation raises no event.
        /// </summary>
        public string CurrentTimeFormat
        {
            get
            {
                return currentTimeFormat;
            }
            private set
            {
                currentTimeFormat = value;
                TimeFormatChanged?.Invoke();
            }
        }

        public TimeAdditionalColumnSettings()
        {
            currentTimeFormat = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();

                var group = new SettingItemSeparatorGroup(string.Empty, 50);

                var shortTimePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.ShortTimePattern;
                var longTimePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern;

                // The third pattern comes from a text replacement on the long time pattern. Its
                // display text applies one more replacement that removes part of it, while the
                // stored value keeps the full pattern.
                var milliTimePattern = Core.Instance.TimeUtils.CultureInfo.DateTimeFormat.LongTimePattern.Replace(
                  customTimeFormatData.pHm(), customTimeFormatData.pwM());

                var values = new List<SelectItem>
                {
                    new SelectItem(milliTimePattern.Replace(customTimeFormatData.rPz(), string.Empty), milliTimePattern),
                    new SelectItem(longTimePattern, longTimePattern),
                    new SelectItem(shortTimePattern, shortTimePattern),
                };

                settings.Add(
                    new SettingItemSelectorLocalized(customTimeFormatData.pke(), values.GetItemByValue(CurrentTimeFormat) ?? values.First(), values)
                    {
                        Text = loc._(customTimeFormatData.hHg(), arg: customTimeFormatData.nVY()),
                        SeparatorGroup = group,
                    });

                return settings;
            }

            set
            {
                var settingsHolder = new SettingsHolder(value);

                // A missing key leaves CurrentTimeFormat unchanged and raises no event; otherwise
                // the selected item's Value string becomes the format and TimeFormatChanged fires.
                if (settingsHolder.TryGetValue(customTimeFormatData.pke(), out var format))
                {
                    CurrentTimeFormat = ((format.Value as SelectItem).Value as string);
                }
            }
        }
    }
}
