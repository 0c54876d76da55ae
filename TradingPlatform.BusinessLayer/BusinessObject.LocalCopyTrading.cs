namespace TradingPlatform.BusinessLayer;

public abstract partial class BusinessObject
{
    /// <summary>Real while the object's connection is known to the core, else a placeholder (Fake).</summary>
    public BusinessObjectState State => this.ConnectionId != null && Core.Instance.Connections[this.ConnectionId] != null
        ? BusinessObjectState.Real
        : BusinessObjectState.Fake;
}
