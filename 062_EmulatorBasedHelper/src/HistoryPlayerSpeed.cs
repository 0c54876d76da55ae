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
    FastForward,
    // 046's Market Replay panel's names: the timer plays with a delay, pause waits for steps (h/sim)
    Timer = Normal,
    Pause = OnTick,
    Maximum = FastForward,
}
