namespace EmulatorBasedHelper;

/// <summary>
/// Says which quote stream history playback is driven by.
/// </summary>
public enum HistoryPlayerSourceType
{
    /// <summary>
    /// Proceed with Last quotes.
    /// </summary>
    Last,
    /// <summary>
    /// Proceed with Mark quotes.
    /// </summary>
    Mark,
    /// <summary>
    /// Proceed with bid.
    /// </summary>
    Bid,
    /// <summary>
    /// Proceed with Ask.
    /// </summary>
    Ask,
    /// <summary>
    /// Proceed with MidPoint quotes.
    /// </summary>
    MidPoint,
    /// <summary>
    /// Proceed with Bid-Ask quotes.
    /// </summary>
    BidAsk,
    /// <summary>
    /// Proceed with DOM quotes.
    /// </summary>
    Dom,
    // the DOM sources 007's simulation controls offer
    Midpoint = MidPoint,
    LoadHistory = 20,
    Combined = 21,
    Classic = 22,
    OnlyNBBO = 23,
    VerticalLine = 24,
    Random = 25,
}
