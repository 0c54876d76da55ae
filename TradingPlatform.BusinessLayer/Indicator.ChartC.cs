namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        /// <summary>The number of decimals the indicator's values are shown with on the chart's scale; -1 (the default)
        /// leaves it to the symbol.</summary>
        public int Digits { get; set; } = -1;
    }
}
