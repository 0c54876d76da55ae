using System;
using TradingPlatform.BusinessLayer;

namespace PluginHelpers
{
    /// <summary>
    /// Represents a time interval
    /// </summary>
    internal class TimeInterval
    {
        /// <summary>
        /// Start time of this interval
        /// </summary>
        public long StartTimeTicks { get; set; }

        /// <summary>
        /// End time of this interval
        /// </summary>
        public long EndTimeTicks { get; set; }

        /// <summary>
        /// Value in this interval
        /// </summary>
        public double Price { get; set; }

        /// <summary>
        /// Start time of this interval
        /// </summary>
        public DateTime StartTime => new DateTime(StartTimeTicks, DateTimeKind.Utc);
        /// <summary>
        /// End time of this interval
        /// </summary>
        public DateTime EndTime => new DateTime(EndTimeTicks, DateTimeKind.Utc);

        /// <summary>
        /// True - if all Historical data from <see cref="StartTime"/> to <see cref="EndTime"/> is loaded
        /// </summary>
        public bool IsClosed { get; set; }

        /// <summary>
        /// Type of interval
        /// </summary>
        public IntervalType Type { get; init; }

        /// <summary>
        /// A new interval is open-ended: EndTime is DateTime.MaxValue until a real end is set, so
        /// any time after StartTime falls inside it.
        /// </summary>
        public TimeInterval() => EndTimeTicks = DateTime.MaxValue.Ticks;
    }
}
