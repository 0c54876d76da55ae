namespace TradingPlatform.BusinessLayer;

// The DOM surface's book panel reads each level's running size and its side's share of the book.
public partial class Level2Item
{
    /// <summary>The sizes of this level and of all better levels of its side (NaN unless asked for).</summary>
    public double Cumulative { get; set; } = double.NaN;

    /// <summary>
    /// This side's share, in percent, of the book down to this level's depth: its cumulative size against the sum of
    /// both sides' cumulative sizes at the same depth (a shorter other side counts with its whole size). NaN unless
    /// asked for.
    /// </summary>
    public double ImbalancePercent { get; set; } = double.NaN;
}
