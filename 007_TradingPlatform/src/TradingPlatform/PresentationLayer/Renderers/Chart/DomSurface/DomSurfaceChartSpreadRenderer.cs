using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
	/// <summary>
	/// The domsurface chart spread renderer.	
	/// </summary>
	public class DomSurfaceChartSpreadRenderer : ChartSpreadRenderer
	{
		#region Constructors

        /// <summary>
        /// Inits object instance
        /// </summary>
        /// <param name="chart"></param>
        public DomSurfaceChartSpreadRenderer(Chart chart): base(chart)
        {
        }
		
		#endregion

		#region Methods

	    /// <summary>
	    /// Returns bid and ask from the historical data
	    /// </summary>
	    /// <param name="symbol"></param>
	    /// <param name="bid"></param>
	    /// <param name="ask"></param>
	    protected override void GetBidAsk(Symbol symbol, out double bid, out double ask)
	    {
	        // Only a DomSurfaceHistoricalData source supplies its own levels; any other data, or a
	        // missing chart or series, falls back to the base renderer.
	        var historicalData = this.chart?.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData;
	        if (historicalData != null)
	        {
	            // Index 0 is taken as the best level on each side; an empty side falls back to the
	            // symbol's live bid or ask rather than leaving the spread undefined.
	            bid = (historicalData.Bids.Length != 0) ? historicalData.Bids[0].Price : symbol.Bid;
	            ask = (historicalData.Asks.Length != 0) ? historicalData.Asks[0].Price : symbol.Ask;
	        }
	        else
	        {
	            base.GetBidAsk(symbol, out bid, out ask);
	        }
	    }

		#endregion
	}
}
