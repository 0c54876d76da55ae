namespace TradingPlatform.BusinessLayer;

/// <summary>A trading request a connection is sending.</summary>
public class RequestEventArgs : EventArgs
{
    public RequestParameters RequestParameters { get; }

    public RequestEventArgs(RequestParameters requestParameters)
    {
        this.RequestParameters = requestParameters;
    }
}
