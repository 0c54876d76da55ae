/*
 * Immutable settings a manager is built from; the factory reads them only when it creates a
 * manager for a new key, so configs passed by later listeners for that key are ignored.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;

namespace StreamConnectionManager.Models;

public readonly struct StreamConnectionManagerConfig
{
    public string Endpoint { get; init; }
    public TimeSpan? PingPeriod { get; init; }
    public TimeSpan? SilentReconnectionPeriod { get; init; }
    public StreamConnectionManagerLimits Limits { get; init; }
    public StreamAdapterFactory StreamAdapterFactory { get; init; }
    public UrlHandler UrlHandler { get; init; }
    public IsReconnectionAllowedPredicate IsReconnectionAllowedPredicate { get; init; }
    public IDebugLogger DebugLogger { get; init; }
}
