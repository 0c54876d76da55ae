namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The sessions template assigned to this symbol (or its exchange or connection), or null.</summary>
    public ISessionsContainer FindSessionsContainer() => Core.Instance.CustomSessions.Assignments.Find(this.ConnectionId, this.ExchangeId, this.Id);
}
