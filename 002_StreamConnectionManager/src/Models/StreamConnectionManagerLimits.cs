/*
 * Read-only limits set once through the constructor; a default instance has all three values at
 * zero because the struct's default value bypasses this constructor.
 */
namespace StreamConnectionManager.Models;

public readonly struct StreamConnectionManagerLimits
{
    public int MaxRequestsPerSecond { get; }
    public int MaxStreamsPerConnector { get; }
    public int SubscriptionsStep { get; }

    public StreamConnectionManagerLimits(int maxRequestsPerSecond, int maxStreamsPerConnector, int subscriptionsStep)
    {
        MaxRequestsPerSecond = maxRequestsPerSecond;
        MaxStreamsPerConnector = maxStreamsPerConnector;
        SubscriptionsStep = subscriptionsStep;
    }
}
