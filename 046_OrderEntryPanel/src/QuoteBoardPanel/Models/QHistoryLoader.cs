/*
 * Loads bar history for tickets on background tasks and reports start and completion through
 * events. Each running task is kept in a lock-guarded dictionary keyed by its ticket. Load widens
 * the requested window one bar span at a time until at least five bars arrive, checking the
 * ticket's token around every request. A task removes its own ticket when it finishes, and Cancel
 * or CancelAll remove tickets early.
 */
namespace QuoteBoardPanel.Models
{
    using global::QuoteBoardPanel.Misc;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    internal sealed class QHistoryLoader
    {
        private readonly Dictionary<LoaderTicket, System.Threading.Tasks.Task> tickets;
        private readonly object ticketsLock = new object();

        public event Action<Guid> OnLoadStarted;

        public event Action<LoaderTicket, HistoricalData> OnHistoricalDataLoaded;

        public QHistoryLoader()
        {
            tickets = new Dictionary<LoaderTicket, System.Threading.Tasks.Task>();
        }

        /// <summary>
        /// A null symbol is ignored; UnSubscribe does the same.
        /// </summary>
        internal void Subscribe(Symbol symbol)
        {
            if (symbol == null)
                return;

            symbol.NewQuote += Symbol_NewQuote;
            symbol.NewLast += Symbol_NewLast;
        }

        internal void UnSubscribe(Symbol symbol)
        {
            if (symbol == null)
                return;

            symbol.NewQuote -= Symbol_NewQuote;
            symbol.NewLast -= Symbol_NewLast;
        }


        /// <summary>
        /// Adding a ticket already in the dictionary throws, so each ticket can be loaded only
        /// once. Passing the token to StartNew also stops a task that has not started yet.
        /// </summary>
        internal void Load(LoaderTicket loaderTicket)
        {
            var token = loaderTicket.CancellationToken.Token;

            var task = System.Threading.Tasks.Task.Factory.StartNew(() =>
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                OnLoadStarted?.Invoke(loaderTicket.Id);

                bool isDataLoaded = false;
                HistoricalData loadedHistoricalData = null;

                //ticks count. Avoid cases when loaded bar is not completed.
                long completionNumber = loaderTicket.Range.ValueType.Ticks;

                while (!isDataLoaded)
                {
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // The first request starts two spans back and each pass adds one more; e.g.
                    // for a span T the windows begin 2T, 3T, 4T ago until five bars come back.
                    completionNumber += loaderTicket.Range.ValueType.Ticks;

                    loadedHistoricalData = loaderTicket.Symbol.GetHistory(
                        loaderTicket.Range.ValueType,
                        loaderTicket.Symbol.HistoryType,
                        Core.Instance.TimeUtils.DateTimeUtcNow.AddTicks(-completionNumber));

                    // Checked again after the blocking request so a cancelled ticket never raises
                    // OnHistoricalDataLoaded.
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    isDataLoaded = loadedHistoricalData.Count >= 5;
                }

                OnHistoricalDataLoaded?.Invoke(loaderTicket, loadedHistoricalData);

                lock (ticketsLock) tickets.Remove(loaderTicket);
            },
                token);

            lock (ticketsLock) tickets.Add(loaderTicket, task);
        }

        internal LoaderTicket GetActiveTicket(Guid id)
        {
            // Null when no running ticket has this Id.
            lock (ticketsLock) return tickets.Keys.Where(x => x.Id == id).FirstOrDefault();
        }

        internal void Cancel(LoaderTicket ticket)
        {
            ticket.CancellationToken.Cancel();
            lock (ticketsLock) tickets.Remove(ticket);
        }

        internal void CancelAll()
        {
            LoaderTicket[] keys;
            // Keys are copied under the lock because Cancel removes entries, which would break an
            // enumeration of the live dictionary.
            lock (ticketsLock) keys = tickets.Keys.ToArray();
            foreach (var key in keys)
            {
                Cancel(key);
            }
        }

        private void Symbol_NewQuote(Symbol symbol, Quote quote)
        {
        }

        private void Symbol_NewLast(Symbol symbol, Last last)
        {
        }
    }
}
