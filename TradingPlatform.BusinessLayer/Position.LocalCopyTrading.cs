namespace TradingPlatform.BusinessLayer;

public partial class Position
{
    /// <summary>Real while the position belongs to a connection, else a placeholder (Fake).</summary>
    public BusinessObjectState State => this.Connection == null ? BusinessObjectState.Fake : BusinessObjectState.Real;
}
