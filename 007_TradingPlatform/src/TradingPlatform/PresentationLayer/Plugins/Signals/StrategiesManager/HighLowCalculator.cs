/*
 * Tracks the highest high and lowest low of a symbol's bars within the trading session that
 * contains the connection's server time. Calculate clears earlier results, finds that session and
 * its opening moment, and requests bar history from that moment. The bar period is chosen to fit
 * the session boundaries. Each in-session bar is folded into the running extremes, and the
 * calculator then stays subscribed to new and updated bars so the extremes keep widening live.
 * Refresh reruns Calculate when no session is held and resets once server time leaves the session.
 * Dispose detaches from and releases the history.
 */
#nullable enable
namespace TradingPlatform.PresentationLayer.Plugins.Signals.StrategiesManager
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    internal sealed class HighLowCalculator: IDisposable
    {
        /// <summary>
        /// True until at least one in-session bar has been processed; while true, CurrentHigh and
        /// CurrentLow still hold the sentinels set by Reset.
        /// </summary>
        private bool noData;
        private bool enable;
        private Symbol? symbol;
        private ISessionsContainer? sessionsContainer;
        private ChartHistoryType historyType;
        private double currentHigh;
        private double currentLow;
        private HistoricalData? historicalData;
        /// <summary>
        /// The session found by the last successful Calculate; Reset sets it to null, and Refresh
        /// treats null as the signal to calculate again.
        /// </summary>
        private ISession? currentSession;

        public bool NoData
        {
            get
            {
                return noData;
            }
            private set
            {
                noData = value;
            }
        }

        public bool Enable
        {
            get
            {
                return enable;
            }
            set
            {
                enable = value;
            }
        }

        public Symbol? Symbol
        {
            get
            {
                return symbol;
            }
            set
            {
                symbol = value;
            }
        }

        public ISessionsContainer? SessionsContainer
        {
            get
            {
                return sessionsContainer;
            }
            set
            {
                sessionsContainer = value;
            }
        }

        public ChartHistoryType HistoryType
        {
            get
            {
                return historyType;
            }
            set
            {
                historyType = value;
            }
        }

        public double CurrentHigh
        {
            get
            {
                return currentHigh;
            }
            private set
            {
                currentHigh = value;
            }
        }

        public double CurrentLow
        {
            get
            {
                return currentLow;
            }
            private set
            {
                currentLow = value;
            }
        }

        public HighLowCalculator()
        {
            NoData = true;
            // Default makes Calculate request the symbol's own history type instead of a
            // chart-specific one.
            HistoryType = ChartHistoryType.Default;
        }

        public void Calculate()
        {
            // Resetting first means that a disabled calculator, a missing symbol or a failed
            // lookup leaves NoData true rather than stale extremes.
            Reset();

            if (!Enable)
            {
                return;
            }

            if (Symbol == null)
            {
                return;
            }

            try
            {
                // A container assigned through SessionsContainer takes precedence over the one the
                // symbol provides.
                var container = SessionsContainer ?? Symbol.FindSessionsContainer();
                if (container == null)
                {
                    return;
                }

                currentSession = container.GetSessionForDate(Symbol.Connection.ServerTime);

                if (currentSession == null)
                {
                    return;
                }

                DateTime time;

                var currentDate = Symbol.Connection.ServerTime;
                time = currentDate.Date;

                if (currentSession.CloseTime > currentSession.OpenTime)
                {
                    time = Symbol.Connection.ServerTime.Date + currentSession.OpenTime;
                }
                else
                {
                    // For a session that wraps past midnight, today's opening time may still be
                    // ahead; for example, with open 18:00 and server time 02:00, today 18:00 is
                    // later than now, so the start moves back to yesterday 18:00.
                    time = Symbol.Connection.ServerTime.Date + currentSession.OpenTime;
                    if (time > Symbol.Connection.ServerTime)
                    {
                        time -= TimeSpan.FromDays(1);
                    }
                }
                
                Period period;
                // Boundaries with seconds need 1-second bars, and whole-hour boundaries allow
                // hourly bars except on the Sim101 vendor; anything else uses minutes. For
                // example, 09:00–17:00 gives HOUR1 and 09:30–16:00 gives MIN1.
                if (currentSession.OpenTime.Seconds != 0 ||
                    currentSession.CloseTime.Seconds != 0)
                {
                    period = Period.SECOND1;
                }
                else if (currentSession.OpenTime.Minutes == 0 &&
                         currentSession.CloseTime.Minutes == 0 &&
                         Symbol.Connection?.VendorName != Vendors.Sim101.Identity.Name)
                {
                    period = Period.HOUR1;
                }
                else
                {
                    period = Period.MIN1;
                }

                // A non-default chart value is cast directly to the business HistoryType, so the
                // two enums are assumed to share values.
                HistoryType historyType = HistoryType == ChartHistoryType.Default
                    ? Symbol.HistoryType
                    : (HistoryType)HistoryType;

                historicalData = Symbol.GetHistory(new HistoryRequestParameters()
                {
                    Aggregation = new HistoryAggregationTime(period, historyType),
                    FromTime = time
                });

                // These subscriptions keep the extremes current after the initial pass, and
                // ReleaseHistory detaches them.
                historicalData.NewHistoryItem += OnNewHistoryItem;
                historicalData.HistoryItemUpdated += OnHistoryItemUpdated;

                foreach (HistoryItemBar item in historicalData)
                {
                    // Only bars whose opening edge falls inside the session's time of day
                    // contribute.
                    if (currentSession.ContainsTime(item.TimeLeft.TimeOfDay))
                    {
                        ProcessBar(item);
                    }
                }
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        public void Refresh()
        {
            if (Symbol == null)
            {
                return;
            }

            if (currentSession == null)
            {
                Calculate();
                return;
            }

            // Once server time leaves the session, Reset clears the extremes and the session, so
            // the next Refresh calls Calculate for the new session.
            if (!currentSession.ContainsTime(Symbol.Connection.ServerTime.TimeOfDay))
            {
                Reset();
            }
        }

        public void Dispose()
        {
            ReleaseHistory();
        }

        private void Reset()
        {
            NoData = true;
            // The decimal limits, cast to double, act as sentinels that the first real bar always
            // replaces through Math.Max and Math.Min.
            CurrentHigh = (double)decimal.MinValue;
            CurrentLow = (double)decimal.MaxValue;
            currentSession = null;

            ReleaseHistory();
        }

        private void ProcessBar(HistoryItemBar bar)
        {
            // The extremes only widen, so an update that lowers a bar's high never shrinks
            // CurrentHigh.
            CurrentHigh = Math.Max(bar.High, CurrentHigh);
            CurrentLow = Math.Min(bar.Low, CurrentLow);
            NoData = false;
        }

        private void ReleaseHistory()
        {
            // The null check and the null assignment make repeated releases, such as Reset
            // followed by Dispose, do nothing extra.
            if (historicalData != null)
            {
                historicalData.NewHistoryItem -= OnNewHistoryItem;
                historicalData.HistoryItemUpdated -= OnHistoryItemUpdated;
                historicalData.Dispose();
                historicalData = null;
            }
        }

        private void OnNewHistoryItem(object? sender, HistoryEventArgs e)
        {
            if (e.HistoryItem is not HistoryItemBar bar)
            {
                return;
            }

            // New bars are filtered by their opening edge, while updated bars below are filtered
            // by their closing edge (TimeRight).
            if (!currentSession.ContainsTime(bar.TimeLeft.TimeOfDay))
            {
                return;
            }

            ProcessBar(bar);
        }

        private void OnHistoryItemUpdated(object? sender, HistoryEventArgs e)
        {
            if (e.HistoryItem is not HistoryItemBar bar)
            {
                return;
            }

            if (!currentSession.ContainsTime(bar.TimeRight.TimeOfDay))
            {
                return;
            }

            ProcessBar(bar);
        }
    }
}
