/*
 * Takes a chart's orders and positions one at a time to add or remove, new trades one by one, and
 * all historical trades as a single array once loading ends.
 */
using TradingPlatform.BusinessLayer;
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public interface IChartTradingObjectsCache
    {
        void AddOrder(IOrder order);

        void AddPosition(Position position);

        void RemoveOrder(IOrder order);

        void RemovePosition(Position position);

        void AddNewTrade(Trade trade);

        void OnHistoricalTradesLoadingFinished(Trade[] trades);
    }
}
