/*
 * An empty class whose only member is a parameterless constructor; it holds no state.
 */
using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class IChartPanelContext
    {
        public IChartPanelContext()
        {
        }
    }
}
