namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>The current spread in ticks (Ask - Bid over the tick size); NaN while either side has no price.</summary>
    public double Spread => double.IsNaN(this.Bid) || double.IsNaN(this.Ask) || this.TickSize <= 0
        ? double.NaN
        : Math.Round((this.Ask - this.Bid) / this.TickSize, 8);

    /// <summary>The quantity step in units (not lots): the lot step times the lot size.</summary>
    public double NotionalValueStep => this.LotStep * this.LotSize;
}
