namespace EmulatorBasedHelper;

/// <summary>
/// Says which prices of a bar are replayed as quotes.
/// </summary>
public enum ModellingSchema
{
    OHLC,
    Close,
    Open,
    EveryPriceInside,
    // 007's simulation controls' bar schemas and execution modes
    TwoPrices = OHLC,
    EveryPrice = EveryPriceInside,
    CloseOpen = 11,
    OneMinute = 12,
    AccordingToHistory = 20,
    AlwaysBetweenBidAndAsk = 21,
    AlwaysMoreFavorablePriceForTrader = 22,
    OnlyTouchBarPricesAccordingToHistory = 23,
}
