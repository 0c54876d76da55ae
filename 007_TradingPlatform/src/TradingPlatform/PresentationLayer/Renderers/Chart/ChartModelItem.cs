/*
 * Wraps a ModelDataType value as a chart MVC model item by storing it as the item's ItemType when
 * the item is constructed.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartModelItem : MvcModelItemBase<ModelDataType>
    {
        public ChartModelItem(ModelDataType value)
        {
            ItemType = value;
        }
    }
}
