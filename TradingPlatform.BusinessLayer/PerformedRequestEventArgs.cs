namespace TradingPlatform.BusinessLayer;

/// <summary>A trading request a connection sent, with the vendor's answer.</summary>
public class PerformedRequestEventArgs : EventArgs
{
    public RequestParameters RequestParameters { get; }
    public object RequestResult { get; }

    public PerformedRequestEventArgs(RequestParameters requestParameters, object requestResult)
    {
        this.RequestParameters = requestParameters;
        this.RequestResult = requestResult;
    }
}
