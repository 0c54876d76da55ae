/*
 * Keeps the ordered list of clocks and reports additions, updates and removals through events.
 * OnTimerTick refreshes each clock's time from UTC and raises the update event for it.
 */
namespace GlobalTimesPanel
{
    using System;
    using static System.TimeZoneInfo;
    using System.Linq;
    using System.Collections.Generic;

    class ClockManager
    {
        private readonly List<Clock> clocks;
        public List<Clock> Clocks { get { return this.clocks; } }
        internal event Action<Clock> OnClockAdded;
        internal event Action<Clock> OnClockUpdated;
        internal event Action<string> OnClockRemoved;

        public ClockManager()
        {
            clocks = new List<Clock>();
        }

        internal void AddNewClock(Clock clock)
        {
            // SortIndex is the clock's position in the list at insertion, and its row never goes
            // below the last clock's row. If the last clock is in row 2 and the new one asks for
            // row 0, the new one is placed in row 2.
            clock.SortIndex = clocks.Count;
            if (clocks.Count > 0 && clock.RowIndex < clocks.Last().RowIndex)
                clock.RowIndex = clocks.Last().RowIndex;
            clocks.Add(clock);
            this.OnClockAdded?.Invoke(clock);
        }

        internal void Update(Clock clock) => this.OnClockUpdated?.Invoke(clock);

        internal Clock GetCloneById(string id) => (Clock)this.GetClock(id).Clone();

        /// <summary>
        /// If no clock has this id, GetClock returns null, nothing is removed, and the removal
        /// event is still raised with the id.
        /// </summary>
        internal void RemoveById(string id)
        {
            var toRemove = this.GetClock(id);
            clocks.Remove(toRemove);
            this.OnClockRemoved?.Invoke(id);
        }

        internal void RemoveAll()
        {
            // Listeners are told about every clock before the list is emptied.
            clocks.ForEach(c =>
            {
                this.OnClockRemoved?.Invoke(c.Id);
            });
            clocks.Clear();
        }

        internal Clock GetClock(string id) => clocks.Find(x => x.Id == id);

        internal void ChangeTimeFormat(TimeFormat timeFormat) => clocks.ForEach(c => c.TimeFormat = timeFormat);

        internal void ChangeClocksStyleType(ClockStyleType clockStyleType) => clocks.ForEach(c => c.Type = clockStyleType);

        internal void OnTimerTick()
        {
            foreach (var clock in clocks)
            {
                clock.DataTime = ConvertTimeFromUtc(DateTime.UtcNow, clock.TimeZoneInfo);
                this.Update(clock);
            }
        }

        internal bool IsEmpty() => !clocks.Any();
    }
}
