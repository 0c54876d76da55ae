// Written for 056 from its callers (the futures chart-history request): holds the reply of one streamer request id;
// the socket handler fills Response and sets isFinish, the requester waits (WaitForResponse) up to a timeout.
namespace TDAmeritradeVendor
{
    internal sealed class ResponseWaiter<T>
    {
        private readonly ManualResetEventSlim received = new(false);
        private volatile bool finished;

        public ResponseWaiter(long requestId) => this.RequestId = requestId;

        public long RequestId { get; }

        public T Response { get; set; }

        public bool isFinish
        {
            get => this.finished;
            set
            {
                this.finished = value;
                if (value) this.received.Set(); else this.received.Reset();
            }
        }

        public bool WaitForResponse(TimeSpan timeout, CancellationToken token)
        {
            try { return this.received.Wait(timeout, token); }
            catch (OperationCanceledException) { return false; }
        }
    }
}
