namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Maps a series' prices onto the values a price scale shows (relative or log) and back; the base maps a value to
    /// itself. <see cref="BasisValue"/> is the price the mapping is taken against.
    /// </summary>
    public abstract class ChartSeriesDataConverter
    {
        public double BasisValue = 1.0;

        public virtual double Calculate(double originalValue) => originalValue;

        public virtual double Revert(double value) => value;

        /// <summary>A value shown by <paramref name="from"/> as <paramref name="to"/> shows it (null: plain prices).</summary>
        public static double Convert(double value, ChartSeriesDataConverter from, ChartSeriesDataConverter to)
        {
            double price = from != null ? from.Revert(value) : value;
            return to != null ? to.Calculate(price) : price;
        }
    }
}
