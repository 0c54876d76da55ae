/*
 * Sends the cell a fresh array of random integers every five seconds, with no outside data source.
 * A System.Threading.Timer created in the constructor calls OnTimerTick on a thread-pool thread.
 * GetValue builds a 2-by-4 array, and ArrayToString turns it into the array text format. Dispose
 * stops the timer.
 */
using System;
using System.Threading;
using TradingPlatform.RTD.Protocol;

namespace EasyRTD.Servers.DataType
{
    /// <summary>
    /// A subscription for timer that provides periodic random numbers.
    /// </summary>
    sealed class TimerSubscription : SubscriptionBase, IDisposable
    {
        private readonly Random _random;
        private readonly Timer _timer;

        /// <summary>
        /// Creates a new subscription for timer data.
        /// </summary>
        /// <param name="topicId">The topic identifier.</param>
        /// <param name="onDataUpdate">The callback invoked when data is updated.</param>
        public TimerSubscription(int topicId, Action<RtdMessageDataBase> onDataUpdate) : base(topicId, onDataUpdate)
        {
            this._random = new Random();
            // A due time of zero fires the first tick at once, so the cell has a value without
            // waiting five seconds.
            this._timer = new Timer(this.OnTimerTick, null, TimeSpan.Zero, TimeSpan.FromSeconds(5));
        }
        
        /// <inheritdoc />
        public override void Dispose()
        {
            this._timer?.Dispose();
            base.Dispose();
        }

        private void OnTimerTick(object state)
        {
            this.OnDataUpdate?.Invoke(
                new RtdMessageDataUpdate<string>
                {
                    TopicId = this.TopicId,
                    Data = this.GetValue()
                });
        }

        private string GetValue()
        {
            // Random.Next excludes its upper bound, so each value lies between 1 and 9,999,999.
            return ArrayToString(
                new[,]
                    {
                     {this._random.Next(1, 10000000), this._random.Next(1, 10000000), this._random.Next(1, 10000000), this._random.Next(1, 10000000)},
                     {this._random.Next(1, 10000000), this._random.Next(1, 10000000), this._random.Next(1, 10000000), this._random.Next(1, 10000000)}
                    });
        }

        private static string ArrayToString(Array values)
        {
            string result = string.Empty;

            // The outer loop walks dimension 1 and the inner loop dimension 0, reading
            // GetValue(col, row). For the 2-by-4 array from GetValue this gives four rows of two
            // values, starting with a[0,0] and a[1,0].
            for (int row = 0; row < values.GetLength(1); row++)
            {
                for (int col = 0; col < values.GetLength(0); col++)
                {
                    if (col == 0)
                    {
                        result += values.GetValue(col, row)?.ToString();
                    }
                    else
                    {
                        result += Strings.SeparatorColumns + values.GetValue(col, row)?.ToString();
                    }
                }
                
                // The row separator goes only between rows, so none follows the last one.
                if (row < values.GetLength(1) - 1)
                {
                    result += Strings.SeparatorRows;
                }
            }

            result = Strings.ArrayPrefix + result + Strings.ArraySuffix;
            return result;
        }
    }
}
