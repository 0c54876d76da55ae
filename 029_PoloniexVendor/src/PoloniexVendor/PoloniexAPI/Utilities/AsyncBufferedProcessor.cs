using System;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer.Utils;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
    /// <summary>
    /// This is an extended <see cref="BufferedProcessor{T}"/> to support asynchronous pattern.
    /// </summary>
    internal class AsyncBufferedProcessor : BufferedProcessor<ApiResponseTicket>
    {
        private Func<ApiResponseTicket, Task> action;

        private int delay;

        /// <summary>
        /// Default constructor.        
        /// Activates the background thread which runs the <see cref="Process(ApiResponseTicket)"/> method.
        /// </summary>
        /// <param name="action">Should be the referrence to have the processing logic.</param>
        /// <param name="messagesPerSecond">Determines the required amount of messages to be processed per second. </param>
        public AsyncBufferedProcessor(Func<ApiResponseTicket, Task> action, int messagesPerSecond)
        {
            this.action = action;
            // Integer division, e.g. 3 per second gives 333 ms; zero throws and more than 1000
            // gives no pause.
            delay = 1000 / messagesPerSecond;
        }

        /// <summary>
        /// Send the new element to the background series of events and wait until its hash is set.
        /// </summary>
        /// <param name="subject">The element to be processeds</param>
        /// <returns></returns>
        public async Task PushAsync(ApiResponseTicket subject)
        {
            // Hash must be set by the action, or this poll loops forever at 100 ms steps.
            Push(subject);

            while (subject.Hash == null)
                await Task.Delay(100);
        }

        /// <summary>
        /// Executes the specified logic in series.
        /// </summary>
        /// <param name="subject"></param>
        protected override void Process(ApiResponseTicket subject)
        {
            // Blocks the worker until the action finishes, so items run strictly one at a time.
            action(subject).Wait();
            // The pause after each item sets the rate limit.
            System.Threading.Thread.Sleep(delay);
        }
    }
}
