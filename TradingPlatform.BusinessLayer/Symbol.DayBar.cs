namespace TradingPlatform.BusinessLayer;

public delegate void DayBarHandler(Symbol symbol, DayBar dayBar);

public partial class Symbol
{
    private DayBarHandler newDayBar;

    public double Open { get; private set; } = double.NaN;
    public double High { get; private set; } = double.NaN;
    public double Low { get; private set; } = double.NaN;
    public double PrevClose { get; private set; } = double.NaN;
    public double Volume { get; private set; } = double.NaN;
    public double OpenInterest { get; private set; } = double.NaN;
    public double Change { get; private set; } = double.NaN;

    /// <summary>The day's statistics; listening subscribes the symbol's quotes (day bars come with them).</summary>
    public event DayBarHandler NewDayBar
    {
        add { lock (this.subscriptionLocker) this.newDayBar += value; this.Subscribe(SubscribeQuoteType.Quote); }
        remove { lock (this.subscriptionLocker) this.newDayBar -= value; this.Unsubscribe(SubscribeQuoteType.Quote); }
    }

    /// <summary>Takes the day bar's values that it carries (not NaN) and raises NewDayBar.</summary>
    private void OnDayBar(DayBar dayBar)
    {
        static void Take(double value, Action<double> set)
        {
            if (!double.IsNaN(value))
                set(value);
        }

        Take(dayBar.Open, v => this.Open = v);
        Take(dayBar.High, v => this.High = v);
        Take(dayBar.Low, v => this.Low = v);
        Take(dayBar.PreviousClose, v => this.PrevClose = v);
        Take(dayBar.Volume, v => this.Volume = v);
        Take(dayBar.QuoteAssetVolume, v => this.QuoteAssetVolume = v);
        Take(dayBar.OpenInterest, v => this.OpenInterest = v);
        Take(dayBar.Change, v => this.Change = v);
        Take(dayBar.Bid, v => this.Bid = v);
        Take(dayBar.BidSize, v => this.BidSize = v);
        Take(dayBar.Ask, v => this.Ask = v);
        Take(dayBar.AskSize, v => this.AskSize = v);
        Take(dayBar.Last, v => this.Last = v);
        Take(dayBar.LastSize, v => this.LastSize = v);
        Take(dayBar.IV, v => this.IV = v);
        Take(dayBar.Delta, v => this.Delta = v);
        Take(dayBar.Gamma, v => this.Gamma = v);
        Take(dayBar.Theta, v => this.Theta = v);
        Take(dayBar.Vega, v => this.Vega = v);
        Take(dayBar.Rho, v => this.Rho = v);
        if (dayBar.Ticks > 0)
            this.Ticks = dayBar.Ticks;
        if (dayBar.Trades > 0)
            this.Trades = dayBar.Trades;
        this.LastQuoteTime = dayBar.Time;
        this.newDayBar?.Invoke(this, dayBar);
    }
}
