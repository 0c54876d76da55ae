namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Shows prices as their change from <see cref="ChartSeriesDataConverter.BasisValue"/> in percent.</summary>
    public class ChartSeriesRelativeDataConverter : ChartSeriesDataConverter
    {
        public override double Calculate(double originalValue) => (originalValue - this.BasisValue) / this.BasisValue * 100.0;

        public override double Revert(double value) => this.BasisValue * (1.0 + value / 100.0);
    }
}
