namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of instrument.</summary>
public enum SymbolType
{
    Unknown,
    Crypto,
    Futures,
    Options,
    Forex,
    Indexes,
    Equities,
    CFD,
    Swap,
    ETF,
    Bonds,
    Synthetic,
    Commodities,
    Spot,
    Warrants,
    Other,

    // other names callers use
    /// <summary>A symbol whose order types are its own (046's order entry takes the request's, not the connection's).</summary>
    Native = 130,
    /// <summary>A market maker's symbol, traded through an account of another connection (046's order entry).</summary>
    MarketMakerHosted = 131,
    Future = Futures,
    Option = Options,
    Index = Indexes,
    Stock = Equities,
    CryptoFuture = 100,
    SyntheticForex,
    /// <summary>Crypto derivatives (perpetual contracts on a pair of currencies).</summary>
    DerivativeCurrencies,
    /// <summary>Economic figures (published actual values).</summary>
    Economic,
    Cryptocurrency = Crypto,
    CRYPTO = Crypto,
    Cfd = CFD,
    OptionsSeries = 110,
    /// <summary>Currency pairs (the synthetics screen's leg lookup names them so).</summary>
    Currency = Forex,
    // the symbol details panel's names
    Equity = Equities,
    Fund = ETF,
    Bond = Bonds,
    Bitcoin = 120,
    // names 035's QUAREVIA vendor uses
    Warrant = Warrants,
    Null = Unknown,
    // the symbol lookup's names
    CryptoFutures = CryptoFuture,
    Derivative = Futures,
    Commodity = Commodities,
    Spread = 132,
    Bundle,
    /// <summary>The symbols a symbol map can be made for (the symbols mapping panel's lookup filter).</summary>
    Mapping,
    // the chart's name: an option calendar spread strategy
    OptionCalendarSpreadStrategy = 140,
    Margin = 400, // the POC line's margin symbols
    Option_Binary = 141, // a binary option (046's event trading panel)
    DarkPool = 142, // a dark pool symbol: the DOM ladder allows no mouse trading on it
}
