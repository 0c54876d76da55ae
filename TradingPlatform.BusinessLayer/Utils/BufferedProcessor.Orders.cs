namespace TradingPlatform.BusinessLayer.Utils;

public abstract partial class BufferedProcessor<T>
{
    /// <summary>How many worker threads Start runs over the queue (one keeps the push order; the watchlist's indicator
    /// loader runs several).</summary>
    public int ProcessTreadsCount { get; set; } = 1;
}

public partial class ActionBufferedProcessor
{
    /// <summary>Actions pushed and not yet taken by a worker (as BufferDepth).</summary>
    public int QueueDepth => this.Count;
}

public static class DoubleFormatOrdersExtensions
{
    /// <summary>The value with the decimals it has (up to ten), as the watchlist shows a spread.</summary>
    public static string Format(this double value) => value.ToString("0.##########", System.Globalization.CultureInfo.InvariantCulture);
}
