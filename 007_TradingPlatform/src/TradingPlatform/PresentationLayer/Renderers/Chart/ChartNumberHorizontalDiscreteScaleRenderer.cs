using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Horizontal nember scale renderer
	/// </summary>
	public class ChartNumberHorizontalDiscreteScaleRenderer : ChartNumberHorizontalScaleRenderer
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="ChartNumberHorizontalDiscreteScaleRenderer"/> class.
		/// </summary>
		/// <param name="settings">Renderer's settings</param>
		public ChartNumberHorizontalDiscreteScaleRenderer(ChartNumberScaleRendererSettings settings) : base(settings)
		{
		}

		/// <inheritdoc />
		protected override List<double> GetStepPoints(double minV, double maxV, int maxWidth = 20)
		{
			var points = new List<double>();
			if (Series == null) return points;

			// Only series values inside [minV, maxV] become candidate ticks, in series order.
			for (int i = 0; i < Series.Count; i++)
			{
				var v = Series.GetValue(i, 0);
				if (v >= minV && v <= maxV)
					points.Add(v);
			}
			var maxP = Rectangle.X + Rectangle.Width;
			var minP = Rectangle.X;
			// CalcStep over the unit range 0..1 gives the fraction of the range per tick, and its
			// inverse is the tick count. For example, a step of 0.2 gives 5 ticks.
			var countDraw = (int)(1 / CalcStep(1, 0, maxP, minP));

			// Thinning divides by the in-range point count. For example, 100 values and 5 ticks
			// give every 20th point, and a step of 1 or less keeps them all.
			var step = points.Count / countDraw;
			if (step <= 1) return points;

			var result  = new List<double>(Series.Count / step);
			
			for (int i = 0; i < points.Count; i += step)
				result.Add(points[i]);

			return result;
		}

		/// <inheritdoc />
		protected override string FormatValue(double value, AxisTypes axis = AxisTypes.AxisY)
		{
			var legend = Series as IChartLegend;
			if (legend != null)
			{
				return legend.Formatter.FormatValue(0, value);
			}
			return base.FormatValue(value);
		}
	}
}
