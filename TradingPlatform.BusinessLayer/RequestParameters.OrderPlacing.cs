namespace TradingPlatform.BusinessLayer;

public abstract partial class RequestParameters
{
    /// <summary>A new request number (for copies of a request).</summary>
    internal static long NewRequestId() => Interlocked.Increment(ref lastRequestId);
}
