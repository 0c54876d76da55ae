/*
 * Shared fields for one price row of book data: price, size, running totals, imbalance, broker,
 * order count and a type tag.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    public abstract class Level2DataItemBase
    {
        public ScalperDataItemType Type;
        public double Price, Size, CumulativeSize, CumulativeCount, CumulativeMoney, Imbalance;
        public string Broker;
        public int NumberOrders;
        protected Level2DataItemBase() { }
    }
}
