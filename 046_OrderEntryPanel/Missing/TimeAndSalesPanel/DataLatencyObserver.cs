using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Watches how late the current symbol's quotes and trades arrive (h/misc; the time and sales panel and the scalper
/// panels show a delay mark from it): the latency is the time from a message's own time to its arrival (by the core's
/// server clock); the data is delayed while that latency is over the limit. OnStateChanged is raised when the data
/// becomes delayed or on time again, and while delayed when the latency changes.
/// </summary>
public class DataLatencyObserver : IDisposable
{
    private readonly object sync = new();
    private Symbol currentSymbol;

    /// <summary>Only an active observer follows its symbol.</summary>
    public bool IsActive { get; set; }

    /// <summary>The latency above which the data counts as delayed (the host's DataLatencyLimitMs setting).</summary>
    public int DataLatencyLimitMs { get; set; } = 5000;

    public TimeSpan DataLatency { get; private set; }

    public bool HasDataDelay { get; private set; }

    public event Action OnStateChanged;

    public Symbol CurrentSymbol
    {
        get => this.currentSymbol;
        set
        {
            lock (this.sync)
            {
                if (ReferenceEquals(this.currentSymbol, value))
                    return;
                if (this.currentSymbol != null)
                {
                    this.currentSymbol.NewQuote -= this.OnNewQuote;
                    this.currentSymbol.NewLast -= this.OnNewLast;
                }
                this.currentSymbol = value;
                if (this.currentSymbol != null)
                {
                    this.currentSymbol.NewQuote += this.OnNewQuote;
                    this.currentSymbol.NewLast += this.OnNewLast;
                }
            }
            // a new symbol starts on time
            this.Update(TimeSpan.Zero);
        }
    }

    /// <summary>The observer shows no text of its own: nothing to localize.</summary>
    public void Localize()
    { }

    private void OnNewQuote(Symbol symbol, Quote quote) => this.OnData(quote.Time);

    private void OnNewLast(Symbol symbol, Last last) => this.OnData(last.Time);

    private void OnData(DateTime time)
    {
        if (!this.IsActive || time == default)
            return;
        var latency = Core.Instance.TimeUtils.DateTimeUtcNow - time;
        this.Update(latency < TimeSpan.Zero ? TimeSpan.Zero : latency);
    }

    private void Update(TimeSpan latency)
    {
        bool delayed = this.IsActive && latency.TotalMilliseconds > this.DataLatencyLimitMs;
        bool changed;
        lock (this.sync)
        {
            changed = delayed != this.HasDataDelay || (delayed && latency != this.DataLatency);
            this.DataLatency = latency;
            this.HasDataDelay = delayed;
        }
        if (changed)
            this.OnStateChanged?.Invoke();
    }

    public void Dispose() => this.CurrentSymbol = null;
}
