/*
 * Holds the data for one exchange. ExchangeInfo carries its fixed identity and trading hours in a
 * source time zone. Exchange wraps it with values filled in later: hours converted to another
 * zone, session length, checked state, creation type and open or closed status. Two ExchangeInfo
 * instances count as equal when group and name match, regardless of their times or zone.
 */
namespace ExchangeTimesPanel.Models
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TimeZone = TradingPlatform.BusinessLayer.TimeZone;

    /// <summary>
    /// Represents an exchange instance.
    /// </summary>
    internal class Exchange
    {
        public ExchangeInfo Info { get; set; }

        /// <summary>
        /// Set from outside; together with ConvertedEndTime it decides the open or closed status.
        /// </summary>
        public TimeSpan ConvertedBeginTime { get; set; }

        public TimeSpan ConvertedEndTime { get; set; }

        public TimeSpan WorkingTime { get; set; }

        public bool IsChecked { get; set; }

        public CreationType CreationType { get; set; }

        public ExchangeStatus Status { get; set; }

        public override string ToString() => $"{Info} : {Status}";
    }

    /// <summary>
    /// Represents an exchange additional information.
    /// </summary>
    internal class ExchangeInfo
    {
        public ExchangeInfo(string group, string name, TimeSpan begin, TimeSpan end, TimeZone timeZone)
        {
            this.Group = group;
            this.Name = name;
            this.BeginTime = begin;
            this.EndTime = end;
            this.TimeZone = timeZone;
        }

        /// <summary>
        /// Without an explicit zone, the hours are read as UTC with a venue zone type.
        /// </summary>
        public ExchangeInfo(string group, string name, TimeSpan begin, TimeSpan end)
            : this(group, name, begin, end, new TimeZone(TimeZoneType.Venue, TimeZoneInfo.Utc))
        {
        }

        /// <summary>
        /// Group name.
        /// </summary>
        public string Group { get; private set; }

        /// <summary>
        /// Name.
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Exchange begin time.
        /// </summary>
        public TimeSpan BeginTime { get; private set; }

        /// <summary>
        /// Exchange end time.
        /// </summary>
        public TimeSpan EndTime { get; private set; }

        /// <summary>
        /// Exchange time zone info.
        /// </summary>
        public TimeZone TimeZone { get; private set; }

        /// <summary>
        /// This is an overload, not an override of Equals(object), so it applies only where it is
        /// called with an ExchangeInfo argument. It compares group and name with ordinal string
        /// equality.
        /// </summary>
        public bool Equals(ExchangeInfo obj)
        {
            // A null argument is never equal, rather than throwing.
            if (obj == null)
            {
                return false;
            }

            return this.Group == obj.Group && this.Name == obj.Name;
        }

        public override string ToString() => $"{this.Group} : {this.Name}";
    }
}
