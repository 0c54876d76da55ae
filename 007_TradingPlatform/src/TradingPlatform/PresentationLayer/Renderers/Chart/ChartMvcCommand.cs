/*
 * Defines a chart command that carries a ChartModelItem built from the given ModelDataType. The
 * command also reports whether handling that kind of change calls for a chart refresh.
 */
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Controller;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public class ChartMvcCommand : MvcCommandBase<ModelDataType>
    {
        public ChartMvcCommand(ModelDataType itemType)
        {
            ModelItem = new ChartModelItem(itemType);
        }

        /// <summary>
        /// True only for the eight listed kinds. Every other kind, such as Style or ShowEmptyBars,
        /// yields false, so ChartMvcController applies the value without refreshing the chart or
        /// marking it for a refresh.
        /// </summary>
        public bool NeedRefreshChart
        {
            get
            {
                switch(ModelItem.ItemType)
                {
                    case ModelDataType.Range:
                    case ModelDataType.Symbol:
                    case ModelDataType.Account:
                    case ModelDataType.HistoryType:
                    case ModelDataType.ShowAllSession:
                    case ModelDataType.LastDate:
                    case ModelDataType.Aggregation:
                    case ModelDataType.SymbolAccountInterval: // the order flow surface panel's history refresh
                        return true;
                    default:
                        return false;
                }
            }
        }
    }
}
