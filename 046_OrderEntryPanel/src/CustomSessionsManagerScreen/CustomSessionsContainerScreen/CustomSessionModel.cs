/*
 * A bindable editing copy of a CustomSession, with every property setter routed through SetValue
 * of BindableEntity. The constructor copies a platform session into the model and ToCustomSession
 * builds a new session back from it, so OpenTime and CloseTime travel as OpenOffset and
 * CloseOffset. IsIntersectWith compares two models by their shared days and their time ranges.
 */
using System;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.Utils;

namespace CustomSessionsManagerScreen.CustomSessionsContainerScreen
{
    /// <summary>Provides data model for <see cref="CustomSession"/>.</summary>
    public class CustomSessionModel : BindableEntity
    {
        private bool isActive;
        private string name;
        private SessionType type;
        private TimeSpan openTime;
        private TimeSpan closeTime;
        private DayOfWeek[] days;

        [Bindable("isActive")]
        public bool IsActive
        {
            get => isActive;
            set => SetValue(ref isActive, value);
        }

        [Bindable("name")]
        public string Name
        {
            get => name;
            set => SetValue(ref name, value);
        }

        [Bindable("type")]
        public SessionType Type
        {
            get => type;
            set => SetValue(ref type, value);
        }

        [Bindable("start")]
        public TimeSpan OpenTime
        {
            get => openTime;
            set => SetValue(ref openTime, value);
        }

        [Bindable("end")]
        public TimeSpan CloseTime
        {
            get => closeTime;
            set => SetValue(ref closeTime, value);
        }

        [Bindable("day")]
        public DayOfWeek[] Days
        {
            get => days;
            set => SetValue(ref days, value);
        }

        /// <summary>
        /// A new interval is built on every read from the current OpenTime and CloseTime, so it
        /// always reflects later edits.
        /// </summary>
        private Interval<TimeSpan> Interval => new(OpenTime, CloseTime);

        /// <summary>Initializes a new instance of <see cref="CustomSessionModel"/>.</summary>
        public CustomSessionModel()
        { }

        /// <summary>Initializes a new instance of <see cref="CustomSessionModel"/>.</summary>
        /// <param name="customSession">The <see cref="CustomSession"/> instance.</param>
        public CustomSessionModel(CustomSession customSession)
        {
            IsActive = customSession.IsActive;
            Name = customSession.Name;
            Type = customSession.Type;
            // The session's offsets become the model's times, bound under the keys "start" and
            // "end".
            OpenTime = customSession.OpenOffset;
            CloseTime = customSession.CloseOffset;
            Days = customSession.Days;
        }

        /// <summary>Converts current model to the CustomSession instance.</summary>
        /// <returns>The CustomSession instance.</returns>
        public CustomSession ToCustomSession()
        {
            return new CustomSession
            {
                IsActive = IsActive,
                Name = Name,
                Type = Type,
                OpenOffset = OpenTime,
                CloseOffset = CloseTime,
                Days = Days,
            };
        }

        /// <summary>
        /// True when the two sessions share a day and their times overlap, or when either
        /// interval equals the default. Matching edges do not
        /// count: 09:00-12:00 and 12:00-15:00 do not intersect.
        /// </summary>
        public bool IsIntersectWith(CustomSessionModel other)
        {
            Interval<TimeSpan> interval = Interval;
            Interval<TimeSpan> otherInterval = other.Interval;
            // Both Days arrays must be non-null, because Enumerable.Intersect throws on a null
            // sequence; this runs before the default-interval check.
            bool hasIntersectingDays = other.Days.Intersect(Days).Any();
            // If either interval equals Interval<TimeSpan>.Default the result is true even when
            // the sessions share no day.
            if (interval == Interval<TimeSpan>.Default || otherInterval == Interval<TimeSpan>.Default)
            {
                return true;
            }

            // Sessions overlap, e.g. 09:00-12:00 against 10:00-13:00, 09:00-12:00 or 08:00-13:00.
            if (hasIntersectingDays && interval.From < otherInterval.To && otherInterval.From < interval.To)
            {
                return true;
            }

            // This catches a range whose close comes before its open. With 09:00-12:00 against
            // 22:00-10:00, the check above fails because 22:00 is not before 12:00, but here 10:00
            // falls inside 09:00-12:00, so the result is true.
            if (hasIntersectingDays && interval.From < otherInterval.To && otherInterval.To < interval.To)
            {
                return true;
            }

            // Reached when no day is shared or the times only touch at an edge.
            return false;
        }
    }
}
