/*
 * Buffers order-history messages in a concurrent queue and writes them to storage in batches from
 * a long-running background task. SaveQuote enqueues each message and raises the flush event once
 * more than 10,000 are pending. The task then wakes, drains the queue into one interval and resets
 * the event. Each saved interval starts where the previous one ended and ends one tick after the
 * last drained message's update time. WaitSaveAllData drains on the caller's thread and then waits
 * for storage to finish.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Storage;

namespace TradingEmulator
{
    public sealed class OrderHistorySaveManager
    {
        /// <summary>
        /// All message order historty are queued.
        /// </summary>
        private readonly ConcurrentQueue<MessageOrderHistory> _all;

        /// <summary>
        /// All message order history are stored.
        /// </summary>
        private readonly OrdersHistoryStorage _storage;

        /// <summary>
        /// Raised by SaveQuote when the backlog passes the threshold; the saving loop blocks on it
        /// between batches.
        /// </summary>
        readonly ManualResetEventSlim _flush;

        public OrderHistorySaveManager(OrdersHistoryStorage historyStorage, DateTime startTime)
        {
            _all = new ConcurrentQueue<MessageOrderHistory>();
            _flush = new ManualResetEventSlim();

            _storage = historyStorage;
            _lastStoredTime = startTime;
        }

        public void SaveQuote(MessageOrderHistory quote)
        {
            _all.Enqueue(quote);
            // The count is checked after the enqueue, so the 10,001st pending message triggers a
            // flush.
            if (_all.Count > 10_000)
                _flush.Set();
        }

        public void StartSavingTask(CancellationToken token)
        {
            Task.Factory.StartNew(() =>
            {
                while (!token.IsCancellationRequested)
                {
                    try
                    {
                        // On cancellation Wait throws OperationCanceledException, which is logged
                        // below, and the loop condition then ends the task.
                        _flush.Wait(token);
                        EnqueueToStorage(token);
                        _flush.Reset();
                    }
                    catch (Exception e)
                    {
                        Core.Instance.Loggers.Log(e);
                    }
                }
            }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
        }

        public OrdersHistoryInterval GetNotSavedHistory(DateTime from, DateTime to)
        {
            return new OrdersHistoryInterval
            {
                OrdersHistory = _all.Where(n => n.LastUpdateTime >= from).Where(n => n.LastUpdateTime < to).ToList()
            };
        }

        public void WaitSaveAllData(CancellationToken token)
        {
            EnqueueToStorage(token);
            _storage?.WaitAllMessagesProcess();
        }       

        void EnqueueToStorage(CancellationToken token)
        {
            var newLastSaved = _lastStoredTime;
            var cache = new List<MessageOrderHistory>();
            // Cancellation stops the drain early, but messages already dequeued are still saved
            // below.
            while (!token.IsCancellationRequested && _all.TryDequeue(out var data))
            {
                cache.Add(data);
                // Example: a last message at 10:00:00.0000000 gives an end of 10:00:00.0000001, so
                // the next interval, which starts there, excludes that message.
                newLastSaved = data.LastUpdateTime.AddTicks(1);
            }

            // When the queue is empty, this saves an empty list with a zero-length interval from
            // _lastStoredTime to itself.
            _storage?.Save(new OrdersHistoryInterval
            {
                OrdersHistory = cache,
                Interval = new Interval<DateTime>(_lastStoredTime, newLastSaved)
            });

            _lastStoredTime = newLastSaved;
        }

        /// <summary>
        /// Holds the end of the last saved interval, which becomes the start of the next one; the
        /// constructor seeds it with startTime.
        /// </summary>
        DateTime _lastStoredTime;
    }
}
