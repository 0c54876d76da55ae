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

    // how a connect attempt ended (ConnectionResult.State): vendors name success Success or Connected
    Success = Connected,
    Cancelled = 8,
    Error,
    ConnectionOpen = Connected,
    // a default connection that opens in the connection wizard (028)
    Wizard = 10,
}
