/*
 * Chooses 12- or 24-hour display by whether the current culture's short time pattern contains a
 * lowercase h, using an ordinal, case-sensitive check. So "h:mm tt" gives HourClock12 and "HH:mm"
 * gives HourClock24. IsChanged uses the same remember-and-compare pattern as the time-zone service
 * and reads the culture of whichever thread calls it.
 */
using System.Globalization;

namespace ExchangeTimesPanel.Models
{
    internal class TimeFormatService : IService
    {
        const string HOUR12_PATTERN = "h";
        private TimeFormat currentTimeFormat;

        public TimeFormatService()
        {
            currentTimeFormat = GetCurrentTimeFormat();
        }

        internal TimeFormat GetCurrentTimeFormat()
        {
            if (CultureInfo.CurrentCulture.DateTimeFormat.ShortTimePattern.Contains(HOUR12_PATTERN))
                return TimeFormat.HourClock12;

            return TimeFormat.HourClock24;
        }

        bool IService.IsChanged()
        {
            var newTimeFormat = GetCurrentTimeFormat();
            bool isChanged = !newTimeFormat.Equals(currentTimeFormat);
            if (isChanged)
                currentTimeFormat = newTimeFormat;
            return isChanged;
        }
    }
}
