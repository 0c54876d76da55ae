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

    Reconnection = 11, // 046's order entry: reconnecting
    Fail = Failed,

    // how a connect attempt ended (ConnectionResult.State): vendors name success Success or Connected
    Success = Connected,
    Cancelled = 8,
    Error,
    ConnectionError = Error,
    ConnectionOpen = Connected,
    // a default connection that opens in the connection wizard (028)
    Wizard = 10,
    /// <summary>The connection screen's names: a closed connection is disconnected; a dropped link being restored.</summary>
    Closed = Disconnected,
    Reconnecting = 11,
    Reconnected,
    /// <summary>A listed connection, ready to be connected (044's initial state).</summary>
    Enabled = Disconnected,
    /// <summary>Not connected (035's Quandl initial state, 046's state after a disconnect).</summary>
    Offline = Disconnected,
    /// <summary>A listed connection to the production (real) servers, ready to be connected (035's Oanda initial state).</summary>
    Prod = Disconnected,
    /// <summary>A connection that was lost and not restored (046's connections selector asks before disconnecting it).</summary>
    Broken = 11,
    /// <summary>Some of the connections are connected, not all (046's control center's connections button).</summary>
    PartiallyConnected = 13,
    // the news panel's names
    CONNECTED = Connected,
    DISCONNECTED = Disconnected,
    RECONNECT_SUCCESS = Reconnected,
    ConnectedBroken = Broken, // the copy-trading panel's name (lct)
}
