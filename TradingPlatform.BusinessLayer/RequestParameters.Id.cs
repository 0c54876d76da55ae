namespace TradingPlatform.BusinessLayer;

public abstract partial class RequestParameters
{
    private static long lastRequestId;

    /// <summary>The request's number, unique in the process; results and refusals name it.</summary>
    public long RequestId { get; set; } = Interlocked.Increment(ref lastRequestId);

    /// <summary>Who sent the request (a panel, a strategy...), for the logs.</summary>
    public string SendingSource { get; set; }
}
