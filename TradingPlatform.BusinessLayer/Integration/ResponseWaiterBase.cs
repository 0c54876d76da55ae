namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// One pending request of a vendor: the vendor keeps it under its request id, the reply handler sets isFinish when the
/// answer is complete, and the requester blocks in WaitForResponse until then, the timeout or cancellation.
/// </summary>
public partial class ResponseWaiterBase
{
    private readonly ManualResetEventSlim finished = new(false);
    private volatile bool finish;

    public ResponseWaiterBase(long requestId) => this.RequestId = requestId;

    public long RequestId { get; }

    /// <summary>Set by a reply handler when the reply tells the request failed.</summary>
    public bool isFailed { get; set; }

    public bool isFinish
    {
        get => this.finish;
        set
        {
            this.finish = value;
            if (value) this.finished.Set(); else this.finished.Reset();
        }
    }

    /// <summary>True when the reply was finished in time; false on timeout or cancellation.</summary>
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
