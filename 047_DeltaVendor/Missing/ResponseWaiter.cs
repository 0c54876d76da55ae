namespace DeltaVendor.API;

/// <summary>
/// Holds the reply to the one request a private stream has in flight: the receive thread stores it and sets
/// isFinish; the sender waits for it (WaitForResponse) up to a timeout or cancellation.
/// </summary>
internal class ResponseWaiter<T>
{
    private readonly ManualResetEventSlim received = new(false);
    private volatile bool finished;

    public T Response { get; set; }

    public bool isFinish
    {
        get => this.finished;
        set
        {
            this.finished = value;
            if (value)
                this.received.Set();
            else
                this.received.Reset();
        }
    }

    /// <summary>Waits for the reply; true when one came.</summary>
    public bool WaitForResponse(TimeSpan timeout, CancellationToken token)
    {
        try
        {
            return this.received.Wait(timeout, token);
        }
        catch (OperationCanceledException)
        {
            return false;
        }
    }

    /// <summary>Drops the last reply so the next one is kept.</summary>
    public void Reset()
    {
        this.Response = default;
        this.isFinish = false;
    }
}
