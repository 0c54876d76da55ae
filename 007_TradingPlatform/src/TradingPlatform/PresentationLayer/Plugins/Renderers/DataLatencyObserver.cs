/*
 * Measures how stale the incoming ticks of one symbol are and reports whether that staleness
 * exceeds a limit. While active, it listens to the symbol's last, quote or mark event, chosen by
 * the symbol's HistoryType. Each tick sets the latency to the current UTC time minus the symbol's
 * quote delay minus the tick time. It flags a delay only on a real-time connection. Setting
 * CurrentSymbol or IsActive attaches and detaches those handlers. A separate ten-second timer logs
 * connection diagnostics while latency stays at 1000 ms or more. Dispose deactivates, clears the
 * symbol and stops the timer.
 */
using System;
using System.Threading;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers {
    /// <summary>
    /// A class for observing data latency for a symbol, providing symbol data latency condition status.
    /// </summary>
    public class DataLatencyObserver : ICurrentSymbol, ILocalizable, IDisposable {
        /// <summary>
        /// Localized prefix built by Localize; formatMessage puts it in front of the latency
        /// figure.
        /// </summary>
        private string message;
        private bool hasDataDelay;
        private TimeSpan dataLatency;
        private Symbol currentSymbol;
        private bool isActive;
        private int dataLatencyLimitMs;
        private string formattedMessage;
        private Action onStateChanged;
        /// <summary>
        /// Created in the constructor; its callback runs on a thread-pool thread, apart from the
        /// tick handlers.
        /// </summary>
        private readonly Timer latencyTimer;

        /// <summary>
        /// Indicates whether the current data latency condition is met.
        /// </summary>
        public bool HasDataDelay {
            get => this.hasDataDelay;
            // Notifies only on a real change, so assigning the same value twice raises
            // OnStateChanged once at most.
            private set {
                bool isModified = this.hasDataDelay != value;
                this.hasDataDelay = value;
                if (isModified) {
                    onStateChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// Represents the current data latency.
        /// </summary>
        public TimeSpan DataLatency {
            get => this.dataLatency;
            // Latency almost always differs between ticks, so this setter fires OnStateChanged on
            // nearly every tick received.
            private set {
                bool isModified = this.dataLatency != value;
                this.dataLatency = value;
                if (isModified) {
                    onStateChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// The current symbol.
        /// </summary>
        public Symbol CurrentSymbol {
            get => this.currentSymbol;
            set {
                // Detach from the old symbol first, or its ticks would keep overwriting the
                // latency of the new one. The resets below raise OnStateChanged if either value
                // was non-default.
                unSubscribe();
                this.currentSymbol = value;
                this.HasDataDelay = false;
                this.DataLatency = default;

                if (this.IsActive) {
                    subscribe();
                }
            }
        }

        /// <summary>
        /// Indicates whether the latency observer is active.
        /// </summary>
        public bool IsActive {
            get => this.isActive;
            set {
                // Guards against subscribing twice when true is assigned repeatedly, which would
                // run the latency update twice per tick.
                if (this.isActive == value) {
                    return;
                }

                this.isActive = value;

                if (this.isActive) {
                    subscribe();
                } else {
                    unSubscribe();
                }
            }
        }

        /// <summary>
        /// Indicates whether the current symbol lacks a real-time connection.
        /// </summary>
        public bool IsSimulated {
            get {
                var symbol = this.CurrentSymbol;

                // A null symbol counts as simulated. A symbol with a null Connection also counts,
                // because null does not match ConnectionType.RealTime.
                if (symbol is null) {
                    return true;
                }

                return symbol.Connection?.Type is not ConnectionType.RealTime;
            }
        }

        /// <summary>
        /// The maximum data latency indicating a data lag, measured in milliseconds.
        /// </summary>
        /// <remarks>
        /// Default: <c>1000</c>.
        /// </remarks>
        public int DataLatencyLimitMs {
            // No range check: with a limit of 0 or below, any positive latency on an active
            // real-time symbol counts as a delay.
            get => this.dataLatencyLimitMs;
            set => this.dataLatencyLimitMs = value;
        }

        /// <summary>
        /// Represents the formatted message for display.
        /// </summary>
        public string FormattedMessage {
            get => this.formattedMessage;
            private set => this.formattedMessage = value;
        }

        /// <summary>
        /// Fires when the observer state changes.
        /// </summary>
        public event Action OnStateChanged {
            add {
                // Lock-free add: combine onto a snapshot, then publish it with CompareExchange. If
                // another thread changed the field in between, the returned value differs from the
                // snapshot and the loop retries.
                Action initialValue = this.onStateChanged;
                Action newValue;
                do {
                    newValue = initialValue;
                    var combinedHandler = (Action)Delegate.Combine(newValue, value);
                    initialValue = Interlocked.CompareExchange(ref this.onStateChanged, combinedHandler, newValue);
                } while (initialValue != newValue);
            }

            remove {
                // Same retry scheme as add, using Delegate.Remove.
                Action initialValue = this.onStateChanged;
                Action newValue;
                do {
                    newValue = initialValue;
                    var combinedHandler = (Action)Delegate.Remove(newValue, value);
                    initialValue = Interlocked.CompareExchange(ref this.onStateChanged, combinedHandler, newValue);
                } while (initialValue != newValue);
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataLatencyObserver"/> class.
        /// </summary>
        public DataLatencyObserver() {
            this.DataLatencyLimitMs = 1000;

            // Localize must run before the timer exists, because a tick calls formatMessage, which
            // needs the message text. The first tick comes 10 s after construction.
            this.Localize();
            this.latencyTimer = new Timer(this.onTimerTick, state: null, TimeSpan.FromSeconds(10), TimeSpan.FromSeconds(10));
        }

        private void subscribe() {
            // Fake and null symbols get no handlers. A HistoryType outside the three cases also
            // attaches nothing, so latency never updates.
            if (this.currentSymbol is null || this.currentSymbol.State == BusinessObjectState.Fake) {
                return;
            }

            switch (this.currentSymbol.HistoryType) {
                case HistoryType.Last:
                    this.currentSymbol.NewLast += this.onNewLast;
                    break;
                case HistoryType.BidAsk:
                    this.currentSymbol.NewQuote += this.onNewQuote;
                    break;
                case HistoryType.Mark:
                    this.currentSymbol.NewMark += this.onNewMark;
                    break;
            }
        }

        private void unSubscribe() {
            if (this.currentSymbol is null) {
                return;
            }

            // Detaches by the symbol's current HistoryType, mirroring subscribe.
            switch (this.currentSymbol.HistoryType) {
                case HistoryType.Last:
                    this.currentSymbol.NewLast -= this.onNewLast;
                    break;
                case HistoryType.BidAsk:
                    this.currentSymbol.NewQuote -= this.onNewQuote;
                    break;
                case HistoryType.Mark:
                    this.currentSymbol.NewMark -= this.onNewMark;
                    break;
            }
        }

        /// <summary>
        /// Each tick handler forwards only the tick time; updateLatency reads CurrentSymbol rather
        /// than the symbol argument.
        /// </summary>
        private void onNewMark(Symbol symbol, Mark mark) {
            this.updateLatency(mark.Time);
        }

        private void onNewQuote(Symbol symbol, Quote quote) {
            this.updateLatency(quote.Time);
        }

        private void onNewLast(Symbol symbol, Last last) {
            this.updateLatency(last.Time);
        }

        public void Localize() {
            this.message = loc._(g.qf.난냧(), null, g.qf.난냪());

            // The message text is refreshed only while a delay is flagged; otherwise the next
            // delayed tick builds it.
            if (this.HasDataDelay) {
                this.FormattedMessage = this.formatMessage();
            }
        }

        public void Dispose() {
            // Deactivating detaches the handlers. Clearing the symbol resets the delay flag and
            // latency, which may notify subscribers before the timer is disposed.
            this.IsActive = false;
            this.CurrentSymbol = null;
            this.latencyTimer.Dispose();
        }

        private void updateLatency(DateTime time) {
            // For example, if now is 12:00:05.000, QuoteDelay is 2 s and the tick time is
            // 12:00:01.500, the latency is 1.5 s. Its TotalMilliseconds of 1500 exceeds the
            // default limit of 1000, so the delay is flagged when active and not simulated.
            this.DataLatency = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow - this.CurrentSymbol.QuoteDelay - time;
            this.HasDataDelay = this.IsActive && !this.IsSimulated && this.DataLatency.TotalMilliseconds > this.DataLatencyLimitMs;

            // When the delay clears, FormattedMessage keeps its last text.
            if (this.HasDataDelay) {
                this.FormattedMessage = this.formatMessage();
            }
        }

        private string formatMessage() {
            // The int cast truncates the latency, so 1500.9 ms is shown as 1500.
            return $"{this.message}{g.qf.냯()}{(int)this.DataLatency.TotalMilliseconds}{g.qf.난냟()}";
        }

        private void onTimerTick(object state) {
            // CurrentSymbol is read once into a local, so a concurrent change on another thread
            // cannot swap it mid-method.
            var symbol = this.CurrentSymbol;
            if (symbol is null) {
                return;
            }

            var connection = symbol.Connection;
            if (connection is null) {
                return;
            }

            if (this.IsActive && !this.IsSimulated) {
                // Uses a fixed 1000 ms threshold, independent of DataLatencyLimitMs.
                if (this.DataLatency.TotalMilliseconds >= 1000) {
                    TimeSpan? pingTime = connection.PingTime;
                    // Ping and round-trip times are shown as whole milliseconds, or as a fixed
                    // placeholder from g.qf when the connection has none.
                    string pingTimeMsg = pingTime.HasValue
                        ? $"{(int)pingTime.Value.TotalMilliseconds}{g.qf.냝()}{loc._("ms", null, g.qf.난냪())}"
                        : g.qf.낒낤();
                    TimeSpan? roundTripTime = connection.RoundTripTime;
                    string avgRoundTripTimeMsg = roundTripTime.HasValue
                        ? $"{(int)roundTripTime.Value.TotalMilliseconds}{g.qf.냝()}{loc._("ms", null, g.qf.난냪())}"
                        : g.qf.낒낤();
                    string totalSubscriptions = $"{connection.TotalSubscriptionsCount}";

                    var message = $"{"Messages in Queue: "}{connection.MessagesQueueDepth}" +
                                  $". Ping time: {pingTimeMsg}" +
                                  $". Avg. Round Trip Time: {avgRoundTripTimeMsg}" +
                                  $". Subscriptions: {totalSubscriptions}";

                    // The headline carries the formatted latency; the detail text carries queue
                    // depth, ping, round-trip time and subscription count. The entry is logged at
                    // Verbose level.
                    TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(connection.Name + " | connection latency to " + symbol.Name + " currently is " + this.formatMessage(), message, LoggingLevel.Verbose, connection.Name);
                }
            }
        }
    }
}
