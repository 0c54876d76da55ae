namespace TradingPlatform.BusinessLayer;

/// <summary>An indicator that works over sessions: the sessions template it currently uses.</summary>
public interface ISessionObserverIndicator
{
    ISessionsContainer SessionContainer { get; }
}
