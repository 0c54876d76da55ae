namespace TradingPlatform.BusinessLayer;

/// <summary>What a connection is for.</summary>
public enum ConnectionType
{
    Broker,
    Simulation,
    LocalActiveBroker,
    Paper,
    Demo,
    // the symbol lookup sorts these kinds first
    Crypto,
    Forex,
}
