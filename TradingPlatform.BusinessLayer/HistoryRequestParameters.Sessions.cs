namespace TradingPlatform.BusinessLayer;

public partial class HistoryRequestParameters
{
    /// <summary>The sessions the history is filtered by; null where the symbol's own sessions apply.</summary>
    public ISessionsContainer SessionsContainer { get; set; }
}
