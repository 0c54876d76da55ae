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
    // 046's Market Replay panel's names: the timer plays with a delay, pause waits for steps
    Timer = Normal,
    Pause = OnTick,
    Maximum = FastForward,
    // 046's backtest panel's names: one quote per step request; with a delay; all at once; in the
    // background (quick backtests, no delay)
    Step = OnTick,
    DoOnce = OnTick,
    DelayedAutoPlay = Normal,
    FullAutoPlay = FastForward,
    Max = FastForward,
    RealTime = TimeDelay,
}
