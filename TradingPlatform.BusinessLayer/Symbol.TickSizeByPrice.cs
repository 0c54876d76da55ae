namespace TradingPlatform.BusinessLayer
{
    public partial class Symbol
    {
        /// <summary>The tick size at the price: that of the range holding it, else the symbol's one tick size.</summary>
        public double GetTickSize(double price) => this.FindVariableTick(price)?.TickSize ?? this.TickSize;
    }
}
