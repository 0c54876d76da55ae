using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>
/// Builds a symbol's day bar for vendors whose feed sends none: the day's (UTC) open, high, low, last, volume and ticks
/// from the vendor's own hourly history since midnight, then kept up to date from the live quotes and trades the
/// vendor passes in. When the day changes (<see cref="CheckIfNeedUpdate"/>) the bars of all symbols are built anew.
/// </summary>
public partial class DayBarMessageFromHistoryCreator : IDisposable
{
    private readonly ConcurrentDictionary<string, DayBar> dayBars = new();
    private readonly ConcurrentDictionary<string, HistoryType> historyTypes = new();
    private CancellationTokenSource cancellation = new();
    private SemaphoreSlim generationSlots;
    private DateTime currentDay;

    /// <summary>The vendor's history loader.</summary>
    public Func<HistoryRequestParameters, IList<IHistoryItem>> LoadHistory { get; set; }

    /// <summary>Where built and updated day bars go (the vendor's PushMessage).</summary>
    public Action<Message> PushMessage { get; set; }

    /// <summary>How many symbols' histories are loaded at the same time.</summary>
    public int GenerationThreadsCount { get; set; } = 1;

    public override void Initialize()
    {
        this.generationSlots = new SemaphoreSlim(Math.Max(1, this.GenerationThreadsCount));
        this.currentDay = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
    }

    /// <summary>Builds the symbol's day bar from today's history (in the background) and pushes it.</summary>
    public void CreateDbFromHistory(string symbolId, HistoryType historyType = HistoryType.Last)
    {
        this.historyTypes[symbolId] = historyType;
        var token = this.cancellation.Token;
        Task.Run(() => this.Generate(symbolId, historyType, token), token);
    }

    private void Generate(string symbolId, HistoryType historyType, CancellationToken token)
    {
        this.generationSlots ??= new SemaphoreSlim(Math.Max(1, this.GenerationThreadsCount));
        this.generationSlots.Wait(token);
        try
        {
            var now = Core.Instance.TimeUtils.DateTimeUtcNow;
            var items = this.LoadHistory?.Invoke(new HistoryRequestParameters
            {
                SymbolId = symbolId,
                Aggregation = new HistoryAggregationTime(Period.HOUR1, historyType),
                FromTime = now.Date,
                ToTime = now,
                CancellationToken = token
            });
            var bars = items?.OfType<HistoryItemBar>().OrderBy(b => b.TicksLeft).ToList();
            if (bars == null || bars.Count == 0 || token.IsCancellationRequested)
                return;

            var dayBar = new DayBar(symbolId, new DateTime(bars[^1].TicksLeft, DateTimeKind.Utc))
            {
                Open = bars[0].Open,
                High = bars.Max(b => b.High),
                Low = bars.Min(b => b.Low),
                Last = bars[^1].Close,
                Volume = bars.Sum(b => b.Volume),
                Ticks = bars.Sum(b => b.Ticks)
            };
            this.CorrectDayBar?.Invoke(dayBar);
            this.dayBars[symbolId] = dayBar;
            this.PushMessage?.Invoke(Copy(dayBar));
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"Day bar of {symbolId}", LoggingLevel.Trace, null);
        }
        finally
        {
            this.generationSlots.Release();
        }
    }

    /// <summary>The symbol's day bar after a trade, or null while it has none.</summary>
    public DayBar ProcessLast(Last last)
    {
        if (last?.SymbolId == null || !this.dayBars.TryGetValue(last.SymbolId, out var dayBar))
            return null;
        lock (dayBar)
        {
            dayBar.Time = last.Time;
            dayBar.Last = last.Price;
            dayBar.LastSize = last.Size;
            dayBar.High = double.IsNaN(dayBar.High) ? last.Price : Math.Max(dayBar.High, last.Price);
            dayBar.Low = double.IsNaN(dayBar.Low) ? last.Price : Math.Min(dayBar.Low, last.Price);
            dayBar.Volume = (double.IsNaN(dayBar.Volume) ? 0 : dayBar.Volume) + last.Size;
            dayBar.Ticks++;
            return Copy(dayBar);
        }
    }

    /// <summary>The symbol's day bar after a quote, or null while it has none.</summary>
    public DayBar ProcessQuote(Quote quote)
    {
        if (quote?.SymbolId == null || !this.dayBars.TryGetValue(quote.SymbolId, out var dayBar))
            return null;
        lock (dayBar)
        {
            dayBar.Time = quote.Time;
            dayBar.Bid = quote.Bid;
            dayBar.BidSize = quote.BidSize;
            dayBar.Ask = quote.Ask;
            dayBar.AskSize = quote.AskSize;
            return Copy(dayBar);
        }
    }

    /// <summary>On a new (UTC) day, builds every symbol's day bar anew from history.</summary>
    public void CheckIfNeedUpdate()
    {
        var today = Core.Instance.TimeUtils.DateTimeUtcNow.Date;
        if (today == this.currentDay)
            return;
        this.currentDay = today;
        this.dayBars.Clear();
        foreach (var pair in this.historyTypes.ToArray())
            this.CreateDbFromHistory(pair.Key, pair.Value);
    }

    private static DayBar Copy(DayBar bar) => new(bar.SymbolId, bar.Time)
    {
        Open = bar.Open, High = bar.High, Low = bar.Low, PreviousClose = bar.PreviousClose, Last = bar.Last,
        LastSize = bar.LastSize, Bid = bar.Bid, BidSize = bar.BidSize, Ask = bar.Ask, AskSize = bar.AskSize,
        Volume = bar.Volume, Trades = bar.Trades, Ticks = bar.Ticks
    };

    public void Dispose()
    {
        this.cancellation.Cancel();
        this.cancellation = new CancellationTokenSource();
        this.dayBars.Clear();
        this.historyTypes.Clear();
    }
}
