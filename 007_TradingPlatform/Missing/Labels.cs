// Chart centre: stand-in for the hidden string holder Labels the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class Labels
{
    public const string Resume_Trailing = "{Labels.Resume_Trailing}";
    public const string TradingLockedHeader = "{Labels.TradingLockedHeader}";
    public const string TradingLockedMessage = "{Labels.TradingLockedMessage}";
    public const string TradingLockedTitle = "{Labels.TradingLockedTitle}";
}
