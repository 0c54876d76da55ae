/*
 * Chart model that forces the ByBid history type once a symbol is set and replaces any assigned
 * aggregation with a Mark-based tick aggregation.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    class DomSurfaceChartModel : ChartMvcModel
    {
        protected override void UpdateHistoryTypeRelation()
        {
            if (Symbol == null)
            {
                return;
            }

            if (ChartHistoryType != ChartHistoryType.ByBid)
            {
                ChartHistoryType = ChartHistoryType.ByBid;
            }
        }

        public override HistoryAggregation Aggregation
        {
            get => base.Aggregation;
            // The assigned value is discarded.
            set => base.Aggregation = new HistoryAggregationTick(HistoryType.Mark);
        }
    }
}
