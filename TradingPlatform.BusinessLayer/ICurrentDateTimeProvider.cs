namespace TradingPlatform.BusinessLayer;

/// <summary>A source of the current (server) time in UTC: a connection, or the platform's clock.</summary>
public interface ICurrentDateTimeProvider
{
    DateTime DateTimeUtcNow { get; }
}
