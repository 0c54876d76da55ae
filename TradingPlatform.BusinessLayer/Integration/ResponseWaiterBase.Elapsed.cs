using System.Diagnostics;

namespace TradingPlatform.BusinessLayer.Integration;

public partial class ResponseWaiterBase
{
    private readonly Stopwatch sinceCreated = Stopwatch.StartNew();

    /// <summary>The time since the request was made (read after the wait: its round trip).</summary>
    public TimeSpan Elapsed => this.sinceCreated.Elapsed;

    /// <summary>Waits without a cancellation token.</summary>
    public bool WaitForResponse(TimeSpan timeout) => this.WaitForResponse(timeout, CancellationToken.None);
}
