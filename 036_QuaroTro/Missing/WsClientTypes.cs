// The part's WebSocket client's absent helper, written from its caller in WebSocketApiClient (its reply waiter is the
// core's ResponseWaiter, its data and error handlers IVendorWSInterface.cs' delegates, joined in PublicApiNames.cs).

namespace QuaroTro.API.Infrastructure
{
    /// <summary>WebSocketApiClient disposes its line enumerator, which holds nothing to release on this runtime.</summary>
    internal static class SpanLineEnumeratorExtensions
    {
        internal static void Dispose(this System.Text.SpanLineEnumerator enumerator) { }
    }
}
