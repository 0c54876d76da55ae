namespace TradingPlatform.BusinessLayer;

/// <summary>A request handed to a vendor through the core; each kind names its RequestType.</summary>
public abstract partial class RequestParameters
{
    public abstract RequestType Type { get; }

    public CancellationToken CancellationToken { get; set; }
}
