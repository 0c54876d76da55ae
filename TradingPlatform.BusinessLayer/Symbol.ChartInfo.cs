using System.Globalization;

namespace TradingPlatform.BusinessLayer
{
    public partial class Symbol
    {
        /// <summary>A price in the precision of the given tick (its own precision, else its tick size's decimals), e.g. a
        /// chart's or a ladder's custom tick size (Renderers/SymbolExtensions).</summary>
        public string FormatPrice(double price, VariableTick tick)
            => tick == null ? this.FormatPrice(price)
                : double.IsNaN(price) ? "NaN" : price.ToString("F" + (tick.Precision ?? GetDecimals(tick.TickSize)), CultureInfo.InvariantCulture);
    }
}
