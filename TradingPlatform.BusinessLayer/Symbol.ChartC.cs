namespace TradingPlatform.BusinessLayer
{
    public partial class Symbol
    {
        /// <summary>An offset without a unit (the chart ruler's ticks distance).</summary>
        public string FormatOffset(double offset) => this.FormatOffset(offset, null);
    }
}
