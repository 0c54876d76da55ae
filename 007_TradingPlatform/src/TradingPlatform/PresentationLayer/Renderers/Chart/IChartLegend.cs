/*
 * A legend that gives a colour for each level and a value formatter.
 */
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public interface IChartLegend
	{
		Color GetColor(int level);

		IChartValueFormatter Formatter { get; }
	}
}
