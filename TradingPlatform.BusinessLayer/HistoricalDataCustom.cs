namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A history whose values an indicator writes itself, one bar per bar of that indicator (same times). Indicators added
/// to it (e.g. a built-in moving average) are calculated over the written values: SetValue fills the current bar and
/// updates them at once.
/// </summary>
public class HistoricalDataCustom : HistoricalData
{
    private readonly Indicator owner;

    public HistoricalDataCustom(Indicator owner)
        : base(owner?.Symbol, new HistoryRequestParameters { Aggregation = owner?.HistoricalData?.Aggregation }, Array.Empty<IHistoryItem>())
    {
        this.owner = owner;
    }

    /// <summary>Sets the prices of the bar offset bars back from the owner's current bar, then updates the indicators.</summary>
    public void SetValue(double open, double high, double low, double close, int offset = 0)
    {
        int target = this.owner.Count;
        bool added = false;
        lock (this.items)
        {
            while (this.items.Count < target)
            {
                int index = this.items.Count;
                var ownerItem = this.owner.HistoricalData != null && index < this.owner.HistoricalData.Count
                    ? this.owner.HistoricalData[index, SeekOriginHistory.Begin]
                    : null;
                this.items.Add(new HistoryItemBar
                {
                    TicksLeft = ownerItem?.TicksLeft ?? 0,
                    TicksRight = ownerItem?.TicksRight ?? 0,
                    Open = double.NaN,
                    High = double.NaN,
                    Low = double.NaN,
                    Close = double.NaN
                });
                added = true;
            }

            int barIndex = this.items.Count - 1 - offset;
            if (barIndex >= 0 && barIndex < this.items.Count && this.items[barIndex] is HistoryItemBar bar)
            {
                bar.Open = open;
                bar.High = high;
                bar.Low = low;
                bar.Close = close;
            }
        }

        this.UpdateIndicators(added ? UpdateReason.NewBar : UpdateReason.NewTick);
    }
}
