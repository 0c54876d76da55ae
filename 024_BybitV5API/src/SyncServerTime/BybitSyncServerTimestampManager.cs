/*
 * Keeps an estimate of the server clock in milliseconds by asking a server time provider for the
 * time and using the local UTC clock to fill the gaps between answers. Start runs one sync right
 * away, then arms a timer that repeats it every 30 seconds on a thread-pool thread.
 * GetSyncTimestamp adds the local time elapsed since the last successful sync to the server time
 * recorded then, and throws unless Start has run.
 */
using System;
using System.Threading;

namespace BybitV5API.SyncServerTime
{
    public class BybitSyncServerTimestampManager : IDisposable
    {
        #region private fields
        private readonly IBybitServerTimeProvider serverTimeProvider;
        /// <summary>
        /// Created disarmed in the constructor; Start arms it for a sync every 30 seconds and Stop
        /// disarms it.
        /// </summary>
        private readonly Timer syncServerTimer;
        /// <summary>
        /// Server time in milliseconds, written together with lastUpdatedSystemTime and only on a
        /// successful sync.
        /// </summary>
        private long lastServerTime;
        private DateTime lastUpdatedSystemTime;
        #endregion

        #region public properties
        public bool IsStarted { get; private set; }
        #endregion

        public BybitSyncServerTimestampManager(IBybitServerTimeProvider serverTimeProvider)
        {
            this.serverTimeProvider = serverTimeProvider;

            // create sync server timer
            this.syncServerTimer = new Timer(this.OnSyncServerTimeHandler, null, Timeout.Infinite, Timeout.Infinite);
        }

        #region public methods

        /// <summary>
        /// Start the timer
        /// </summary>
        public void Start()
        {
            // A second call to Start does nothing.
            if (IsStarted) return;

            // sync now
            OnSyncServerTimeHandler(null);

            // start timer
            this.syncServerTimer.Change(TimeSpan.Zero, TimeSpan.FromMilliseconds(30_000));
            // The zero due time above queues another sync straight after the synchronous one.
            this.IsStarted = true;
        }


        /// <summary>
        /// Stop the timer
        /// </summary>
        public void Stop()
        {
            if (!IsStarted) return;

            this.syncServerTimer.Change(Timeout.Infinite, Timeout.Infinite);
            this.IsStarted = false;
        }

        /// <summary>
        /// Get the server-synchronized timestamp in milliseconds
        /// </summary>
        public long GetSyncTimestamp()
        {
            if (!IsStarted)
            {
                throw new Exception("The 'SyncServerManager' wasn't started.");
            }

            // Example: with a last server time of 5_000 ms and 1_200 ms elapsed locally since that
            // sync, the result is 6_200.
            var elapsedMilliseconds = (long)(DateTime.UtcNow - this.lastUpdatedSystemTime).TotalMilliseconds;
            var timestamp = this.lastServerTime + elapsedMilliseconds;

            return timestamp;
        }

        #endregion

        #region private methods
        private void OnSyncServerTimeHandler(object? state)
        {
            try
            {
                using CancellationTokenSource cts = new CancellationTokenSource(TimeSpan.FromSeconds(30));

                var nanoTimestamp = this.serverTimeProvider.GetNanoServerTime(cts.Token, out var serverTimeString);
                // Integer division turns nanoseconds into milliseconds, e.g. 5_250_000_000 becomes
                // 5_250, dropping the remainder.
                var timestamp = nanoTimestamp / 1_000_000;

                // A null time string keeps the previous values; any exception, including
                // cancellation after 30 seconds, is swallowed below with the same effect.
                if (serverTimeString != null)
                {
                    this.lastServerTime = timestamp;
                    this.lastUpdatedSystemTime = DateTime.UtcNow;
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion

        public void Dispose()
        {
            // The timer is disarmed before it is disposed.
            this.Stop();

            this.syncServerTimer.Dispose();
        }

    }
}
