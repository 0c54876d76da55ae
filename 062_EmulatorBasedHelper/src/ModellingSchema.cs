namespace EmulatorBasedHelper;

/// <summary>
/// Says which prices of a bar are replayed as quotes.
/// </summary>
public enum ModellingSchema
{
    OHLC,
    Close,
    Open,
    EveryPriceInside
}
