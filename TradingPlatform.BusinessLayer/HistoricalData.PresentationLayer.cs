namespace TradingPlatform.BusinessLayer;

/// <summary>How a history's indicators are calculated while it loads: all at once after loading, or item by item.</summary>
public enum IndicatorCalculationBehavior
{
    OnLoading,
    UseSmartProcessing,
}

/// <summary>A history item added to or changed in a history.</summary>
public class HistoryEventArgs : EventArgs
{
    public IHistoryItem HistoryItem { get; set; }

    /// <summary>Set by a history processor when the updated item's volume analysis must be calculated again.</summary>
    public bool ResetVolumeAnalysisRequired { get; set; }

    public HistoryEventArgs() { }

    public HistoryEventArgs(IHistoryItem historyItem)
    {
        this.HistoryItem = historyItem;
    }
}

public partial class HistoricalData
{
    /// <summary>Raised when an item is added (a new bar begins).</summary>
    public event EventHandler<HistoryEventArgs> NewHistoryItem;

    /// <summary>Raised when the last item changes (a quote updates the current bar).</summary>
    public event EventHandler<HistoryEventArgs> HistoryItemUpdated;

    public IndicatorCalculationBehavior IndicatorCalculationBehavior { get; set; }

    protected void OnNewHistoryItem(IHistoryItem item) => this.NewHistoryItem?.Invoke(this, new HistoryEventArgs(item));

    protected void OnHistoryItemUpdated(IHistoryItem item) => this.HistoryItemUpdated?.Invoke(this, new HistoryEventArgs(item));

    /// <summary>The time left until the current bar of a time aggregation closes, as h:mm:ss (empty for other aggregations or no items).</summary>
    public string GetTimeToNextBar()
    {
        var period = this.Aggregation?.GetPeriod ?? Period.TICK1;
        if (period.Duration == TimeSpan.Zero || this.Count == 0)
            return string.Empty;
        var last = this[0, SeekOriginHistory.End];
        var left = last.TimeLeft + period.Duration - Core.Instance.TimeUtils.DateTimeUtcNow;
        if (left < TimeSpan.Zero)
            left = TimeSpan.Zero;
        return $"{(int)left.TotalHours}:{left.Minutes:00}:{left.Seconds:00}";
    }
}
