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
    // exchanges 007's symbol lookup filters out of a replay
    Kraken = 100,
    Coinbase = 101,
    Deribit = 102,
    // 046's Market Replay / Trading Simulator panels' names
    Emulator = 103,
    Zen = 104,
    BluZen = 105,
    // connection kinds 046's historical symbol settings keep out of its symbol lookup
    Virtual = 106,
    Backtesting = 107,
    GenericBacktesting = 108,
    // a connection opening a saved backtest result (046's backtest panel)
    Backtester = 109,
    // 007's data latency observer: a connection to the live market (a broker's); the others count as simulated
    RealTime = Broker,
}
