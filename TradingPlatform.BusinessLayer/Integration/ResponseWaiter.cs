namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// A pending request whose reply handler leaves its answer in Response before it sets isFinish.
/// </summary>
public class ResponseWaiter<T> : ResponseWaiterBase
{
    public ResponseWaiter(long requestId) : base(requestId)
    {
    }

    public T Response { get; set; }
}
