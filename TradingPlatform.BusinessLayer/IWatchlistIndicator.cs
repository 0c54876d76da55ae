namespace TradingPlatform.BusinessLayer;

/// <summary>An indicator that a watchlist can show: how many bars of history it needs at least.</summary>
public interface IWatchlistIndicator
{
    int MinHistoryDepths { get; }
}
