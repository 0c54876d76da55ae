using TradingPlatform.BusinessLayer.Misc;

namespace TradingPlatform.BusinessLayer;

public abstract partial class HistoryProcessor
{
    private SessionTransitionMonitor sessionTransitionMonitor;

    /// <summary>Follows the processed times through the sessions of the request's sessions container (made once the request is set).</summary>
    protected SessionTransitionMonitor SessionTransitionMonitor =>
        this.sessionTransitionMonitor ??= new SessionTransitionMonitor(this.HistoryRequestParameters?.SessionsContainer);
}
