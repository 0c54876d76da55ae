using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Statistic renderer provides number values
	/// </summary>
	public class ChartCumulativeScaleRenderer : ChartNumberHorizontalScaleRenderer
	{
		/// <summary>
		/// Method returns renderered series in more useful format
		/// </summary>
		public IChartLegendSeries LegendSeries
		{
			// The cast throws if Series is set but does not implement IChartLegendSeries.
			get { return (IChartLegendSeries)Series; }
		}

		/// <summary>
		/// Statistic renderer provides number values
		/// </summary>
		public ChartCumulativeScaleRenderer(ChartNumberScaleRendererSettings settings) : base(settings)
		{
		}

		/// <summary>
		/// size of each step
		/// </summary>
		static double[] fixedSteps = { 10000000, 5000000, 1000000, 500000, 100000, 50000, 20000, 10000, 5000, 2000, 1000, 500, 200, 100, 50, 20, 10, 5, 1, 0.0000001 };

		/// <inheritdoc />
		protected override double[] FixedSteps
		{
			get { return fixedSteps; }
		}

		/// <inheritdoc />
		protected override double CalcStep(double maxV, double minV, double maxC, double minC, int itemheight = 38, decimal? minChange = null)
		{
			// A fixed item height of 50 replaces the caller's itemheight. Steps below 1 are raised
			// to 1, so a cumulative scale never shows fractional divisions.
			var step = base.CalcStep(maxV, minV, maxC, minC, 50);
			if (step < 1) return 1;
			return step;
		}

		/// <inheritdoc />
		protected override string FormatValue(double value, AxisTypes axis = AxisTypes.AxisY)
		{
			var legend = Series as IChartLegend;
			if (legend != null)
			{
				// The legend formatter takes precedence. Its first argument is always 0, and the
				// axis argument is ignored.
				return legend.Formatter.FormatValue(0, value);
			}
			return base.FormatValue(value);
		}
	}
}
