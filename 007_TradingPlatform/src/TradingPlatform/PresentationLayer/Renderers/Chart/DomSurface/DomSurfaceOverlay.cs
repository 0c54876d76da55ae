/*
 * Chart overlay that passes its chart and history type to the base and caches no screen data.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;

public class DomSurfaceOverlay : ChartOverlay
{
	public DomSurfaceOverlay(Chart chart, ChartHistoryType historyType) : base(chart, historyType)
	{
	}

	public override void CacheScreenData(int fromIndex, int toIndex)
	{
	}

}
