using System;
using System.Threading;

namespace WooXVendor.Core
{
    /// <summary>
    /// One pending stream request's answer (WooXStreamConnectionAdapter.SendRequest): the parser sets Response and
    /// isFinish, the sender waits until then, the time is up or the token is cancelled.
    /// </summary>
    internal class ResponseWaiter<T> where T : class
    {
        private readonly ManualResetEventSlim finished = new ManualResetEventSlim(false);
        private volatile bool finish;

        public ResponseWaiter(int requestId)
        {
            this.RequestId = requestId;
        }

        public int RequestId { get; }

        public T Response { get; set; }

        public bool isFinish
        {
            get => this.finish;
            set
            {
                this.finish = value;
                if (value)
                    this.finished.Set();
            }
        }

        public bool WaitForResponse(TimeSpan timeout, CancellationToken cancellationToken)
        {
            try
            {
                return this.finished.Wait(timeout, cancellationToken);
            }
            catch (OperationCanceledException)
            {
                return false;
            }
        }
    }
}
