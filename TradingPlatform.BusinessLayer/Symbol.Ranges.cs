namespace TradingPlatform.BusinessLayer;

/// <summary>The symbol's day range and change in price, ticks and percent (the alerts' symbol fields).</summary>
public partial class Symbol
{
    /// <summary>The spread in percent of the mid price; NaN while either side has no price.</summary>
    public double SpreadPercentage => double.IsNaN(this.Bid) || double.IsNaN(this.Ask) || this.Bid + this.Ask == 0
        ? double.NaN
        : (this.Ask - this.Bid) / ((this.Ask + this.Bid) / 2) * 100;

    /// <summary>The day's range in price: High - Low.</summary>
    public double GetRangeValue() => this.High - this.Low;

    /// <summary>The day's range in ticks.</summary>
    public double GetTickRange() => this.TickSize <= 0 ? double.NaN : Math.Round(this.GetRangeValue() / this.TickSize, 8);

    /// <summary>The day's range in percent of the low.</summary>
    public double GetRange() => double.IsNaN(this.Low) || this.Low == 0 ? double.NaN : this.GetRangeValue() / this.Low * 100;

    /// <summary>The change of the last price against the previous close, in price.</summary>
    public double GetChangeValue() => this.Last - this.PrevClose;

    /// <summary>The change of the last price against the previous close, in ticks.</summary>
    public double GetTickChange() => this.TickSize <= 0 ? double.NaN : Math.Round(this.GetChangeValue() / this.TickSize, 8);
}
