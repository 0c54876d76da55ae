/*
 * Holds a minimum and a maximum value as two public fields.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class MinMax
	{
		public double Min;
		public double Max;
	}
}
