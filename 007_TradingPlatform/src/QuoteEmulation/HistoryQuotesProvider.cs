/*
 * Loads a symbol's history over a time range in steps on a background task, turns each merged
 * history item into quotes through a generator, and buffers them in a concurrent queue for a
 * consumer. A subclass constructor must set _quoteGenerator and _aggregations before it calls
 * StartLoading. RequestQuotes opens a gate that lets loading continue, and the loader closes it
 * again once 10000 quotes are buffered. Waiters passed to RequestQuotes are signalled when a quote
 * is queued or loading ends.
 */
namespace QuoteEmulation {
    using System;
    using System.Collections.Concurrent;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using SimulationEnvironmentControls.Models;
    using EmulatorBasedHelper;

    internal abstract class HistoryQuotesProvider {
        /// <summary>
        /// Split into download steps sized by the first aggregation.
        /// </summary>
        private readonly Interval<DateTime> _interval;

        /// <summary>
        /// Set to true only by the loading task, after the last interval or when loading fails.
        /// </summary>
        private bool _loadingFinished;
        private readonly Symbol _symbol;
        private readonly ConcurrentQueue<QuotesHolder> _quotes;
        /// <summary>
        /// Starts unset, so no history is fetched until the first RequestQuotes call.
        /// </summary>
        private readonly ManualResetEventSlim _loadingAllowed;
        /// <summary>
        /// Each waiter is dequeued and signalled once, then dropped.
        /// </summary>
        private ConcurrentQueue<CountdownEvent> _waiters;
        protected readonly CancellationTokenSource _cancellationTokenSource;

        protected QuoteGeneratorBase _quoteGenerator;
        protected HistoryAggregation[] _aggregations;

        public DateTime NextTime {
            get {
                // DateTime.MaxValue is later than any real time, so an empty buffer never compares
                // as the earliest.
                if (!_quotes.TryPeek(out var quote)) return DateTime.MaxValue;
                return quote.QuoteTime;
            }
        }
        public bool Finished => _loadingFinished && !_quotes.Any();
        /// <summary>
        /// With 9999 buffered quotes loading still proceeds; the check runs only after a whole
        /// interval, so the buffer can grow well past 10000.
        /// </summary>
        public bool NeedUpdateCache => _quotes.Count < 10000 && !_loadingFinished;
        /// <summary>
        /// A consumer should block only when nothing is buffered and more may still arrive.
        /// </summary>
        public bool NeedWaitCache => !_quotes.Any() && !_loadingFinished;

        protected HistoryQuotesProvider(Symbol symbol, QuoteGenerationParametersBase parameters, DateTime from, DateTime to) {
            _symbol = symbol;

            _interval = new Interval<DateTime>(from, to);

            _quotes = new ConcurrentQueue<QuotesHolder>();

            _waiters = new ConcurrentQueue<CountdownEvent>();

            _loadingAllowed = new ManualResetEventSlim();
            _loadingAllowed.Reset();

            _cancellationTokenSource = new CancellationTokenSource();
        }

        public void Cancel() => _cancellationTokenSource?.Cancel();

        public void RequestQuotes(CountdownEvent waiter) {
            if (waiter != null) _waiters.Enqueue(waiter);
            // A waiter that comes after loading ended is released at once.
            if (_loadingFinished) SignalWaiters();
            _loadingAllowed.Set();
        }

        /// <summary>
        /// Returns the default value when the buffer is empty.
        /// </summary>
        public QuotesHolder Dequeue() {
            _quotes.TryDequeue(out var quote);
            return quote;
        }

        protected void StartLoading(CancellationToken token) {
            // LongRunning gives this loop its own thread, since it can block on the gate for a
            // long time; cancelling the token makes Wait throw, which the catch handles like any
            // failure.
            Task.Factory.StartNew(() => {
                try {
                    var step = _symbol.GetHistoryDownloadingStep(_aggregations.First());

                    var intervals = _interval.Split(step);

                    foreach (var interval in intervals.ToArray()) {
                        _loadingAllowed.Wait(token);
                        LoadInterval(interval, token);
                        // Closes the gate when the buffer is full, so the next interval waits for
                        // another RequestQuotes.
                        if (!NeedUpdateCache) _loadingAllowed.Reset();
                    }

                    // _loadingFinished is set before waiters are released, so a woken consumer
                    // already sees NeedWaitCache as false.
                    _loadingFinished = true;

                    SignalWaiters();
                } catch (Exception ex) {
                    Core.Instance.Loggers.Log(ex);
                    // On failure, consumers are still told loading ended, so none wait forever.
                    _loadingFinished = true;
                    SignalWaiters();
                }
            }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        private void LoadInterval(Interval<DateTime> interval, CancellationToken token) {
            // Every aggregation's items for this interval go into one merger, which is disposed
            // when the interval is done.
            using var merger = new HistoryItemsMerger();

            foreach (var aggregation in _aggregations) {
                var items = _symbol.GetHistory(new HistoryRequestParameters {
                    SymbolId = _symbol.Id,
                    FromTime = interval.From,
                    ToTime = interval.To,
                    Aggregation = aggregation,
                    CancellationToken = token,
                }).Select(i => i).ToList();

                merger.Add(new HistoryItemsSource(items));
            }

            while (merger.MoveNext()) {
                foreach (var quote in _quoteGenerator.Generate(merger.Current)) {
                    _quotes.Enqueue(quote);
                    // Signalling after every quote wakes a waiting consumer as soon as the first
                    // quote is ready.
                    SignalWaiters();
                }
            }
        }

        private void SignalWaiters() {
            while (true) {
                    if (!_waiters.TryDequeue(out var waiter)) break;
                    waiter.Signal();
                }
        }
    }
}
