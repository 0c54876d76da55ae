namespace TradingPlatform.BusinessLayer;

/// <summary>An object that belongs to one connection (deal tickets of a connection's events and requests).</summary>
public interface IConnectionBindedObject
{
    string ConnectionId { get; }
}
