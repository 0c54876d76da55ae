// The part's absent WebSocket client helpers, written from their callers in WebSocketApiClient (its data and error
// handlers are IVendorWSInterface.cs' delegates, joined in PublicApiNames.cs).
using System.Text.Json;

namespace QuaroTro.API.Infrastructure
{
    /// <summary>Waits for the reply with one request id; the receiver sets Response and isFinish.</summary>
    internal class ResponseWaiter<T> where T : class
    {
        internal long Id { get; }
        internal volatile T Response;
        internal volatile bool isFinish;

        internal ResponseWaiter(long id) => Id = id;

        internal bool WaitForResponse(TimeSpan timeout, CancellationToken token)
        {
            var end = DateTime.UtcNow + timeout;
            while (!isFinish && DateTime.UtcNow < end && !token.IsCancellationRequested)
                Thread.Sleep(10);
            return isFinish;
        }
    }
}

namespace QuaroTro.API.Infrastructure
{
    /// <summary>WebSocketApiClient disposes its line enumerator, which holds nothing to release on this runtime.</summary>
    internal static class SpanLineEnumeratorExtensions
    {
        internal static void Dispose(this System.Text.SpanLineEnumerator enumerator) { }
    }
}
