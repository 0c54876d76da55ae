namespace EmulatorBasedHelper;

/// <summary>
/// Says how fast stored quotes are played back.
/// </summary>
public enum HistoryPlayerSpeed
{
    /// <summary>
    /// Process one quote.
    /// </summary>
    QuoteByQuote,
    /// <summary>
    /// Process quotes with delaying time.
    /// </summary>
    TimeDelay,
    /// <summary>
    /// Process quotes all at once.
    /// </summary>
    NoDelay,
    Fast,
    Normal,
    OnTick,
    FastForward
}
