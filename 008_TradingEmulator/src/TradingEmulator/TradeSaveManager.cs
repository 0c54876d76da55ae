/*
 * Buffers trades in a concurrent queue and writes them in batches to a UsersTradesStorage, each
 * batch tagged with the time interval it covers. SaveQuote enqueues and, once more than 10000
 * trades are queued, signals the long-running loop from StartSavingTask, which drains the queue
 * and then resets the signal. WaitSaveAllData drains synchronously and then waits for the storage
 * to finish. Consecutive batches touch: each interval starts where the previous one ended, and the
 * first starts at the constructor's start time.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;
using TradingPlatform.BusinessLayer.Utils.UserTradesLocalStorage;

namespace TradingEmulator
{
    public sealed class TradeSaveManager
    {
        /// <summary>
        /// Exclusive end of the last saved interval and start of the next one.
        /// </summary>
        private DateTime lastSavedQuoteDateTime;
        private readonly ConcurrentQueue<MessageTrade> messageQueue;
        private readonly UsersTradesStorage historyStorage;
        private readonly ManualResetEventSlim ManualResetEvent;

        public TradeSaveManager(UsersTradesStorage historyStorage, DateTime startTime)
        {
            messageQueue = new ConcurrentQueue<MessageTrade>();
            ManualResetEvent = new ManualResetEventSlim();
            this.historyStorage = historyStorage;
            lastSavedQuoteDateTime = startTime;
        }

        public void SaveQuote(MessageTrade quote)
        {
            messageQueue.Enqueue(quote);
            if (messageQueue.Count > 10000)
            {
                ManualResetEvent.Set();
            }
        }

        public void StartSavingTask(CancellationToken token)
        {
            Task.Factory.StartNew(() => {
                while (!token.IsCancellationRequested)
                {
                    try
                    {
                        ManualResetEvent.Wait(token);
                        SaveHistory(token);
                        // Reset comes after the save, so a Set made by SaveQuote while saving is
                        // cleared; the loop then waits until a later enqueue passes the threshold
                        // again.
                        ManualResetEvent.Reset();
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        /// <summary>
        /// Reads the queue without dequeuing and keeps trades in [from, to); trades already
        /// dequeued by a save in progress are in neither this result nor the queue.
        /// </summary>
        public UserTradesInterval GetNotSavedHistory(DateTime from, DateTime to)
        {
            return new UserTradesInterval()
            {
                Trades = messageQueue.Where(x => x.DateTime >= from).Where(x => x.DateTime < to).ToList()
            };
        }

        public void WaitSaveAllData(CancellationToken token)
        {
            SaveHistory(token);
            historyStorage?.WaitAllMessagesProcess();
        }

        private void SaveHistory(CancellationToken token)
        {
            DateTime maxTime = default(DateTime);
            List<MessageTrade> trades = new List<MessageTrade>();
            while (messageQueue.TryDequeue(out MessageTrade quote))
            {
                trades.Add(quote);

                // The end comes from the last dequeued trade, not the latest time seen, plus one
                // tick to make the end exclusive; a last trade at 10:00:00.0000000 gives an end of
                // 10:00:00.0000001.
                maxTime = quote.DateTime.AddTicks(1);

                // On cancellation the batch ends with the trade just dequeued.
                if (token.IsCancellationRequested)
                {
                    break;
                }
            }

            // With an empty queue there is nothing to save and the last saved time stays as is.
            if (trades.Count == 0)
            {
                return;
            }
            // With no storage the batch is dropped, yet the last saved time still moves forward.
            historyStorage?.Save(new UserTradesInterval()
            {
                Trades = trades,
                Interval = new Interval<DateTime>(lastSavedQuoteDateTime, maxTime)
            });
            lastSavedQuoteDateTime = maxTime;
        }
    }
}
