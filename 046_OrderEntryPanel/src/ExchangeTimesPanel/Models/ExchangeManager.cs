namespace ExchangeTimesPanel.Models
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Provides a manager worker <see cref="Exchange"/> instance.
    /// </summary>
    internal sealed class ExchangeManager
    {
        private readonly TerminalTimeZoneService terminalTimeZone;

        /// <summary>
        /// Initialize a new instance of <see cref="ExchangeManager"/> class.
        /// </summary>
        /// <param name="terminalTimeZone">The terminal time zone service.</param>
        public ExchangeManager(TerminalTimeZoneService terminalTimeZone)
        {
            this.terminalTimeZone = terminalTimeZone;

            this.AvailableExchanges = new List<Exchange>();
            this.SelectedExchanges = new List<Exchange>();
        }

        /// <summary>
        /// Trapped when the <see cref="Exchange"/> instance is selected.
        /// </summary>
        internal event Action<Exchange> OnExchangeSelected;

        /// <summary>
        /// Trapped when the <see cref="Exchange"/> instance is unselected.
        /// </summary>
        internal event Action<Exchange> OnExchangeUnselected;

        /// <summary>
        /// Trapped when the <see cref="Exchange"/> instance is updated.
        /// </summary>
        internal event Action<Exchange> OnExchangeUpdated;

        /// <summary>
        /// The int is the target position in SelectedExchanges.
        /// </summary>
        internal event Action<Exchange, int> OnExchangeMoved;

        /// <summary>
        /// Gets or sets the list of avaliable exchanges.
        /// </summary>
        public List<Exchange> AvailableExchanges { get; private set; }

        /// <summary>
        /// Gets or sets the list of selected exchanges.
        /// </summary>
        public List<Exchange> SelectedExchanges { get; set; }

        /// <summary>
        /// Stored entries are added as available first, so the selected list can only match
        /// exchanges that already exist. Duplicates are skipped by AddExchange.
        /// </summary>
        public void Populate(IList<ExchangeInfo> selectedExchanges, IList<ExchangeInfo> storedExchanges)
        {
            // AvailableExchanges is not cleared, so calling this again keeps the earlier entries.
            this.SelectedExchanges.Clear();

            foreach (ExchangeInfo exchange in storedExchanges)
            {
                this.AddExchange(exchange, CreationType.Specific);
            }

            // Selected entries with no matching stored exchange are ignored. A duplicate entry
            // adds the same exchange to SelectedExchanges twice.
            foreach (ExchangeInfo exchangeInfo in selectedExchanges)
            {
                Exchange exchange = this.FindExchange(exchangeInfo.Group, exchangeInfo.Name);

                if (exchange != null)
                {
                    exchange.IsChecked = true;
                    this.SelectedExchanges.Add(exchange);
                    this.PopulateExchange(exchange);
                    this.OnExchangeSelected?.Invoke(exchange);
                }
            }
        }

        internal bool AddExchange(ExchangeInfo exInfo, CreationType type)
        {
            var exchange = new Exchange
            {
                Info = exInfo,
                CreationType = type,
            };

            // Returns false and leaves the existing entry as it is when an entry with the same
            // group and name is already there.
            if (this.AvailableExchanges.Any(ex => ex.Info.Equals(exInfo)))
            {
                return false;
            }

            this.AvailableExchanges.Add(exchange);

            return true;
        }

        internal void MoveSelectedExchange(int index, string group, string name)
        {
            Exchange exchange = this.FindExchange(group, name);

            if (exchange == null)
            {
                return;
            }

            // Removing before inserting means the index counts positions in the list without the
            // moved item. An index greater than the remaining count throws
            // ArgumentOutOfRangeException.
            this.SelectedExchanges.Remove(exchange);
            this.SelectedExchanges.Insert(index, exchange);

            this.OnExchangeMoved?.Invoke(exchange, index);
        }

        internal void UpdateStatus()
        {
            foreach (Exchange exchange in this.AvailableExchanges.Where(ex => ex.IsChecked))
            {
                ExchangeStatus oldStatus = exchange.Status;
                // Uses times converted earlier, so they may be stale until
                // RePopulateSelectedExchanges runs again.
                exchange.Status = this.IsClose(exchange.ConvertedBeginTime, exchange.ConvertedEndTime) ? ExchangeStatus.Closed : ExchangeStatus.Open;

                if (oldStatus != exchange.Status)
                {
                    // Raised only when the status actually changes, so repeated polling stays
                    // quiet.
                    this.OnExchangeUpdated?.Invoke(exchange);
                }
            }
        }

        /// <summary>
        /// Creates the list of the terminal selected <see cref="Exchange"/> instance and populates properties.
        /// </summary>
        internal void RePopulateSelectedExchanges()
        {
            // Converts again for every checked exchange, so a change of terminal time zone takes
            // effect. The event is raised even if nothing changed.
            foreach (Exchange exchange in this.AvailableExchanges.Where(ex => ex.IsChecked))
            {
                this.PopulateExchange(exchange);
                this.OnExchangeUpdated?.Invoke(exchange);
            }
        }

        internal void SelectExchange(string groupName, string exName)
        {
            Exchange selectedExchange = this.FindExchange(groupName, exName);

            if (selectedExchange != null)
            {
                // Stops a second copy and a second selected event from being raised.
                if (this.SelectedExchanges.Contains(selectedExchange))
                {
                    return;
                }

                this.SelectedExchanges.Add(selectedExchange);
                selectedExchange.IsChecked = true;
                this.PopulateExchange(selectedExchange);

                this.OnExchangeSelected?.Invoke(selectedExchange);
            }
        }

        internal void UnSelectExchange(string groupName, string exName)
        {
            Exchange exchange = this.FindExchange(groupName, exName);

            if (exchange != null)
            {
                this.UnSelectExchange(exchange);
            }
        }

        internal void SelectGroupExchange(string groupName)
        {
            foreach (Exchange exchange in this.AvailableExchanges.Where(ex => ex.Info.Group == groupName))
            {
                if (!this.SelectedExchanges.Contains(exchange))
                {
                    exchange.IsChecked = true;
                    this.SelectedExchanges.Add(exchange);
                    this.PopulateExchange(exchange);

                    this.OnExchangeSelected?.Invoke(exchange);
                }
            }
        }

        /// <summary>
        /// Raises the unselected event for every exchange in the group, including ones that were
        /// not selected.
        /// </summary>
        internal void UnSelectGroupExchange(string groupName)
        {
            foreach (Exchange exchange in this.AvailableExchanges.Where(ex => ex.Info.Group == groupName))
            {
                this.SelectedExchanges.Remove(exchange);
                exchange.IsChecked = false;

                this.OnExchangeUnselected?.Invoke(exchange);
            }
        }

        /// <summary>
        /// Raises the unselected event for every available exchange, selected or not.
        /// </summary>
        internal void Clear()
        {
            foreach (Exchange exchange in this.AvailableExchanges)
            {
                this.UnSelectExchange(exchange);
            }
        }

        /// <summary>
        /// Populates the <see cref="Exchange"/> properties.
        /// </summary>
        private void PopulateExchange(Exchange ex)
        {
            this.Convert(
                ex.Info.BeginTime,
                ex.Info.EndTime,
                ex.Info.TimeZone.TimeZoneInfo,
                out TimeSpan convertedBeginTime,
                out TimeSpan convertedEndTime,
                out TimeSpan workingTime);

            ex.ConvertedBeginTime = convertedBeginTime;
            ex.ConvertedEndTime = convertedEndTime;
            ex.WorkingTime = workingTime;

            ex.Status = this.IsClose(convertedBeginTime, convertedEndTime) ? ExchangeStatus.Closed : ExchangeStatus.Open;
        }

        /// <summary>
        /// Unselects the specified <see cref="Exchange"/> instance.
        /// </summary>
        /// <param name="exchange">The exchange that needs to be unselected.</param>
        private void UnSelectExchange(Exchange exchange)
        {
            this.SelectedExchanges.Remove(exchange);
            exchange.IsChecked = false;

            this.OnExchangeUnselected?.Invoke(exchange);
        }

        /// <summary>
        /// Check time in order to know whether exchange is open or close.
        /// </summary>
        /// <param name="from">The begin time of exchange.</param>
        /// <param name="end">The end time af exchange.</param>
        /// <returns>True if exchange is closed at the current time (via terminal timezone).</returns>
        private bool IsClose(TimeSpan from, TimeSpan end)
        {
            DateTime localTime = this.terminalTimeZone.GetCurrentTime();

            // An overnight session, e.g. 22:00 to 06:00, is open either after the begin time or
            // before the end time.
            if (from > end)
            {
                // The boundaries count as closed: at exactly 22:00:00 or 06:00:00 the status is
                // Close.
                return !(localTime.TimeOfDay > from || localTime.TimeOfDay < end);
            }

            // Equal begin and end times, e.g. 09:00 to 09:00, come out as closed all day.
            return !(localTime.TimeOfDay > from && localTime.TimeOfDay < end);
        }

        /// <summary>
        /// Finds <see cref="Exchange"/> instance by <see cref="Exchange.Info"/> properties.
        /// </summary>
        private Exchange FindExchange(string groupName, string name) => this.AvailableExchanges.FirstOrDefault(ex => ex.Info.Name == name && ex.Info.Group == groupName);

        private void ConvertToDateTime(TimeSpan from, TimeSpan to, out DateTime fromDT, out DateTime toDT)
        {
            DateTime localNow = this.terminalTimeZone.GetCurrentTime();
            DateTime localTomorrow = localNow.AddDays(1);

            // Uses the terminal's current date but the exchange's clock time, so the date assumed
            // during zone conversion follows the terminal's calendar.
            fromDT = new DateTime(localNow.Year, localNow.Month, localNow.Day, from.Hours, from.Minutes, from.Seconds);
            // An end time at or before the begin time is put on the next day, e.g. 22:00 to 06:00
            // gives 8 hours; equal times give 24 hours.
            toDT = to.Ticks > from.Ticks ?
                new DateTime(localNow.Year, localNow.Month, localNow.Day, to.Hours, to.Minutes, to.Seconds) :
                new DateTime(localTomorrow.Year, localTomorrow.Month, localTomorrow.Day, to.Hours, to.Minutes, to.Seconds);
        }

        /// <summary>
        /// Convert to time from any specified timezone.
        /// </summary>
        /// <param name="from">Open time in source timezone.</param>
        /// <param name="to">Close time in source timezone.</param>
        /// <param name="sourceTZ">Source timezone.</param>
        /// <param name="convertedFrom">Open time in terminal timezone.</param>
        /// <param name="convertedTo">Close time in terminal timezone.</param>
        private void Convert(
            TimeSpan from,
            TimeSpan to,
            TimeZoneInfo sourceTZ,
            out TimeSpan convertedFrom,
            out TimeSpan convertedTo,
            out TimeSpan workingTime)
        {

            this.ConvertToDateTime(from, to, out DateTime fromDT, out DateTime toDT);

            TimeZoneInfo destTZ = this.terminalTimeZone.GetTerminalTimeZone().TimeZoneInfo;

            // Only the time of day is kept, so a shift across midnight drops the date, e.g. 20:00
            // UTC to UTC+5 gives 01:00.
            convertedFrom = TimeZoneInfo.ConvertTime(fromDT, sourceTZ, destTZ).TimeOfDay;
            convertedTo = TimeZoneInfo.ConvertTime(toDT, sourceTZ, destTZ).TimeOfDay;
            // Measured on the unconverted values, so it does not take a daylight-saving change
            // inside the session into account.
            workingTime = toDT.Subtract(fromDT);
        }
    }
}
