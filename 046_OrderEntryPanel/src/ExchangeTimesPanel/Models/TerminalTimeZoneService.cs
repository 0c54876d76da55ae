/*
 * Reads the platform's selected terminal time zone and the current time in that zone, and
 * remembers the zone it saw last. IsChanged compares the live zone with that copy using Equals and
 * stores the new zone when they differ. Each change is therefore reported once, to whichever
 * caller sees it first; ServiceCollection polls this every second.
 */
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;
using System;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer;

namespace ExchangeTimesPanel.Models
{
    internal class TerminalTimeZoneService : IService
    {
        private TimeZone currentTimeZone;

        public TerminalTimeZoneService()
        {
            currentTimeZone = GetTerminalTimeZone();
        }

        internal TimeZone GetTerminalTimeZone()
        {
            return Core.Instance.TimeUtils.SelectedTimeZone;
        }

        internal DateTime GetCurrentTime()
        {
            return Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(Core.Instance.TimeUtils.DateTimeUtcNow);
        }

        bool IService.IsChanged()
        {
            var newTimeZone = GetTerminalTimeZone();
            bool isChanged = !newTimeZone.Equals(currentTimeZone);
            if (isChanged)
                currentTimeZone = newTimeZone;
            return isChanged;
        }
    }
}
