namespace TradingPlatform.BusinessLayer;

/// <summary>State of a connection.</summary>
public enum ConnectionState
{
    Disconnected,
    Connecting,
    Connected,
    Disconnecting,
    Failed,
    RecoveryFailed,
    Registered,
    Release,

    Fail = Failed,
}
