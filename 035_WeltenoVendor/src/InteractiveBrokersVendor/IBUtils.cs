/*
 * Throttles market-data requests sent to an IIBClient to at most 35 per rolling second. Process
 * records each request's send time in a queue that persists across calls. It drops entries older
 * than one second and blocks when the window is over the limit. It then dispatches to
 * RequestMarketData or CancelMarketData by request type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace InteractiveBrokersVendor
{
    internal sealed class IBRequestRequestProcessor : BufferedProcessor<IBRequest>
    {
        /// <summary>
        /// Also the queue's initial capacity, which only presizes it; the Queue still grows past
        /// 35.
        /// </summary>
        private const int MAX_MESSAGE_PER_SECOND = 35;

        private readonly IIBClient clientSocket;
        /// <summary>
        /// Send times in arrival order, oldest at the front, kept across Process calls so the
        /// window spans many requests.
        /// </summary>
        private readonly Queue<DateTime> sendedMessagesTime;

        public IBRequestRequestProcessor(IIBClient clientSocket)
        {
            this.sendedMessagesTime = new Queue<DateTime>(MAX_MESSAGE_PER_SECOND);
            this.clientSocket = clientSocket;
        }

        protected override void Process(IBRequest message)
        {
            // The current time is enqueued before trimming and counting, so the request being
            // handled counts toward its own window.
            var startInterval = DateTime.UtcNow;
            sendedMessagesTime.Enqueue(startInterval);

            // Keep only the requests for the last 1 second
            while (sendedMessagesTime.Any())
            {
                var first = sendedMessagesTime.Peek();
                if (startInterval - first <= TimeSpan.FromSeconds(1))
                {
                    break;
                }
                sendedMessagesTime.Dequeue();
            }

            // More than 35 timestamps left in the window means this would be the 36th send within
            // one second. Example: if the oldest is 0.8 s old, it is dropped and the thread waits
            // 0.2 s.
            if (sendedMessagesTime.Count > MAX_MESSAGE_PER_SECOND)
            {
                Core.Instance.Loggers.Log("IBClient: maximum messages per second limit reached.", LoggingLevel.System);
                var firstSendedRequestTime = sendedMessagesTime.Dequeue();
                // The trim loop keeps only entries at most one second old, so this delay is zero
                // or positive; Wait blocks the thread running Process, holding back later requests
                // too.
                Task.Delay(TimeSpan.FromSeconds(1) - (startInterval - firstSendedRequestTime)).Wait();
            }

            // Only these two request types reach the client; any other IBRequest subtype does
            // nothing here, though its timestamp still counts toward the limit.
            if (message is IBRequestRequestMarketData requestMarketData)
            {
                clientSocket.RequestMarketData(requestMarketData.TickerId, requestMarketData.Contract, requestMarketData.GenericTickList, requestMarketData.Snapshot);
                return;
            }

            if (message is IBRequestCancelMarketData cancelMarketData)
            {
                clientSocket.CancelMarketData(cancelMarketData.TickerId);
                return;
            }
        }
    }

    internal abstract class IBRequest
    {
        protected IBRequest() { }
    }

    internal sealed class IBRequestCancelMarketData : IBRequest
    {
        public readonly int TickerId;

        public IBRequestCancelMarketData(int tickerId)
        {
            TickerId = tickerId;
        }
    }

    internal sealed class IBRequestRequestMarketData : IBRequest
    {
        public readonly int TickerId;
        public readonly IBApi.Contract Contract;
        public readonly string GenericTickList;
        public readonly bool Snapshot;

        public IBRequestRequestMarketData(int tickerId, IBApi.Contract contract, string genericTickList , bool snapshot)
        {
            TickerId = tickerId;
            Contract = contract;
            GenericTickList = genericTickList;
            Snapshot = snapshot;
        }
    }
}
