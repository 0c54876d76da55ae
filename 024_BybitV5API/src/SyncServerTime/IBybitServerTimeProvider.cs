using System.Threading;

namespace BybitV5API.SyncServerTime
{
    /// <summary>
    /// This class provides synconized in time 
    /// for provide nonce for upcoming calls to Bybit
    /// made by <see cref="BybitRestClient"/>.
    /// </summary>
    public interface IBybitServerTimeProvider
    {
        /// <summary>
        /// Gets the current UTC time.
        /// When <see cref="BybitRestClientOptions.AutoTimestamp"/> is true,   
        /// server time is used, otherwise, local time.
        /// </summary>
        /// <remarks>
        /// The returned value is a snapshot and applies to the current call.
        /// </remarks>
        long GetNanoServerTime(CancellationToken token, out string error);
    }
}
