namespace TradingPlatform.BusinessLayer;

public enum NativeAlignment
{
    Unknown,
    Left,
    Center,
    Right,
    /// <summary>No alignment of its own (a table column's unlisted content alignment).</summary>
    Any,
    // the chart price levels' names
    Near = Left,
    Far = Right,
}
