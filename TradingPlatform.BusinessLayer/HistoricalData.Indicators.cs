namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Indexing, the indicators calculated over the history, and its live part: a history that reaches up to now (no
/// end time) follows its symbol's trades while indicators are on it, updating its last bar (a new tick) or adding bars.
/// </summary>
public partial class HistoricalData : IDisposable
{
    private readonly List<Indicator> indicators = new();
    private bool isSubscribed;

    /// <summary>An item counted from the oldest (Begin) or from the newest (End).</summary>
    public virtual IHistoryItem this[int index, SeekOriginHistory origin = SeekOriginHistory.End]
    {
        get
        {
            lock (this.items)
            {
                int i = origin == SeekOriginHistory.Begin ? index : this.items.Count - 1 - index;
                if (i < 0 || i >= this.items.Count)
                    throw new ArgumentOutOfRangeException(nameof(index), $"The history has {this.items.Count} items, not {index} ({origin})");
                return this.items[i];
            }
        }
    }

    public Indicator[] Indicators
    {
        get
        {
            lock (this.indicators)
                return this.indicators.ToArray();
        }
    }

    /// <summary>Adds the indicator and calculates it over every item of the history.</summary>
    public void AddIndicator(Indicator indicator)
    {
        if (indicator == null)
            return;

        lock (this.indicators)
        {
            if (this.indicators.Contains(indicator))
                return;
            this.indicators.Add(indicator);
        }

        try
        {
            indicator.Attach(this);
        }
        catch
        {
            lock (this.indicators)
                this.indicators.Remove(indicator);
            throw;
        }

        this.SubscribeLive();
    }

    public void RemoveIndicator(Indicator indicator)
    {
        bool removed;
        lock (this.indicators)
            removed = this.indicators.Remove(indicator);
        if (!removed)
            return;

        indicator.Detach();
        lock (this.indicators)
        {
            if (this.indicators.Count == 0)
                this.UnsubscribeLive();
        }
    }

    public virtual void Dispose()
    {
        foreach (var indicator in this.Indicators)
            this.RemoveIndicator(indicator);
        this.UnsubscribeLive();
        this.StopLive();
    }

    /// <summary>Adds an item at the end and updates the indicators for the new bar.</summary>
    protected void AddItem(IHistoryItem item)
    {
        lock (this.items)
            this.items.Add(item);
        this.UpdateIndicators(UpdateReason.NewBar);
    }

    /// <summary>Updates the indicators after the last item changed (a new tick of the current bar).</summary>
    protected void UpdateIndicators(UpdateReason reason)
    {
        int count = this.Count;
        foreach (var indicator in this.Indicators)
        {
            try
            {
                indicator.Calculate(count, reason);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, $"Indicator {indicator.Name}: update failed");
            }
        }
    }

    private void SubscribeLive()
    {
        lock (this.indicators)
        {
            if (this.isSubscribed || this.Symbol == null || this.ToTime != default || this.Aggregation == null || this is HistoricalDataCustom)
                return;
            this.isSubscribed = true;
        }
        this.Symbol.NewLast += this.SymbolOnNewLast;
    }

    private void UnsubscribeLive()
    {
        lock (this.indicators)
        {
            if (!this.isSubscribed)
                return;
            this.isSubscribed = false;
        }
        this.Symbol.NewLast -= this.SymbolOnNewLast;
    }

    private void SymbolOnNewLast(Symbol symbol, Last last)
    {
        if (this.Aggregation is HistoryAggregationTick)
        {
            this.AddItem(new HistoryItemLast { TicksLeft = last.Time.Ticks, Price = last.Price, Volume = last.Size, AggressorFlag = last.AggressorFlag });
            return;
        }

        long periodTicks = this.Aggregation.GetPeriod.Ticks;
        if (periodTicks <= 0)
            return;

        HistoryItemBar bar;
        lock (this.items)
            bar = this.items.Count > 0 ? this.items[^1] as HistoryItemBar : null;

        long time = last.Time.Ticks;
        if (bar != null && time < bar.TicksLeft + periodTicks)
        {
            lock (this.items)
            {
                bar.High = Math.Max(bar.High, last.Price);
                bar.Low = Math.Min(bar.Low, last.Price);
                bar.Close = last.Price;
                bar.Volume += last.Size;
                bar.Ticks++;
            }
            this.UpdateIndicators(UpdateReason.NewTick);
            return;
        }

        long left = time - time % periodTicks;
        this.AddItem(new HistoryItemBar
        {
            TicksLeft = left,
            TicksRight = left + periodTicks - 1,
            Open = last.Price,
            High = last.Price,
            Low = last.Price,
            Close = last.Price,
            Volume = last.Size,
            Ticks = 1
        });
    }
}
