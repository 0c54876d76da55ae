namespace TradingPlatform.BusinessLayer
{
    public partial class Symbol
    {
        /// <summary>The tick size at the price: the symbol's variable tick whose price range holds it, else the tick size.</summary>
        public double GetTickSize(double price)
        {
            var tick = this.VariableTickList?.FirstOrDefault(t => t != null && t.CheckPrice(price));
            return tick != null && tick.TickSize > 0 ? tick.TickSize : this.TickSize;
        }
    }
}
