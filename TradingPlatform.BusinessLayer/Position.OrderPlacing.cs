namespace TradingPlatform.BusinessLayer;

public partial class Position : ITradingObject
{
    /// <summary>The position's profit in ticks at the price it would close at now (bid for a long, ask for a short).</summary>
    public double GrossPnLTicks
    {
        get
        {
            double closePrice = this.Side == Side.Buy ? this.Symbol?.Bid ?? double.NaN : this.Symbol?.Ask ?? double.NaN;
            if (double.IsNaN(closePrice))
                closePrice = this.Symbol?.Last ?? double.NaN;
            if (this.Symbol == null || double.IsNaN(closePrice))
                return 0;
            double ticks = this.Symbol.CalculateTicks(this.OpenPrice, closePrice);
            return this.Side == Side.Buy ? ticks : -ticks;
        }
    }
}
