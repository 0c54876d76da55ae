/*
 * Lets a DOM surface chart zoom out past the base horizontal scale by raising an aggregation size,
 * and fits the vertical range to order book depth. When XScale equals 1, zoom out climbs a fixed
 * ladder of aggregation sizes, passing each to DomSurfaceChart and redrawing its buffer; zoom in
 * walks back down the ladder before the base zoom takes over. AutoFit takes the price range from
 * the visible history items, then from the current book in the historical data, and otherwise
 * defers to the base AutoFit.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
	/// <summary>
	/// Represents the dom surface chart window.
	/// </summary>
	public class DomSurfaceChartWindow : ChartWindow
	{
		#region Fields

        /// <summary>
        /// Aggregation ladder indexed by currentBucket; the zoom methods keep that index between 1
        /// and the last index, 12.
        /// </summary>
        private readonly int[] buckets = {1, 1, 2, 3, 4, 5, 10, 20, 50, 100, 200, 500, 1000};
        /// <summary>
        /// Index into buckets; 1 is the lowest value ZoomIn goes to, so zooming in at index 1 goes
        /// straight to the base zoom.
        /// </summary>
        private int currentBucket = 1;

		#endregion
		
		#region Properties
		
		/// <summary>
		/// Gets the dom surface chart.
		/// </summary>
		public DomSurfaceChart DomSurfaceChart { get; init; }

	    /// <inheritdoc />
	    public override bool CanZoomIn => this.currentBucket > 1 || base.CanZoomIn;

	    /// <inheritdoc />
	    public override bool CanZoomOut => Math.Abs(this.XScale - 1.0) < double.Epsilon ? this.currentBucket < this.buckets.Length - 1 : base.CanZoomOut;

		#endregion
		
		#region Constructors

        /// <summary>
        /// Inits object instance
        /// </summary>
        public DomSurfaceChartWindow(ChartPriceScaleRenderer priceScaleRender, ChartPriceScaleRenderer leftPriceScaleRender) : base(priceScaleRender, leftPriceScaleRender)
        {
        }

		#endregion

		#region Methods

        /// <summary>
        /// Zooms in the chart
        /// </summary>
        public override void ZoomIn(bool mainStep)
        {
            // Aggregation is undone before the horizontal scale changes: at index 3 (aggregation
            // 3) one zoom in gives index 2 and aggregation 2, and the base zoom runs only at index
            // 1.
            if (this.currentBucket > 1)
            {
                this.currentBucket--;
                this.DomSurfaceChart.RequestedAggregation = this.buckets[this.currentBucket];
                this.DomSurfaceChart.RedrawBuffer();
            }
            else
            {
                base.ZoomIn(mainStep);
            }
        }
        
        /// <summary>
        /// Zooms out the chart
        /// </summary>
        public override void ZoomOut(bool mainStep)
        {
            // Aggregation grows only while the base scale is at 1; otherwise the base zoom out
            // runs first, so zoom in and zoom out pass through scale and ladder in opposite
            // orders.
            if (Math.Abs(this.XScale - 1.0) < double.Epsilon)
            {
                // At the last index (aggregation 1000) zoom out does nothing, matching CanZoomOut
                // returning false.
                if (this.currentBucket < this.buckets.Length - 1)
                {
                    this.currentBucket++;
                    // From index 1, one zoom out gives index 2 and requests aggregation 2; the
                    // buffer redraw makes the chart use the new size.
                    this.DomSurfaceChart.RequestedAggregation = this.buckets[this.currentBucket];
                    this.DomSurfaceChart.RedrawBuffer();
                }
            }
            else
            {
                base.ZoomOut(mainStep);
            }
        }

        /// <summary>
        /// Performs auto-fit, which adapts chart axis scales to current chart window size and from/to range
        /// </summary>
        public override void AutoFit(bool reset = false)
        {
            try
            {
                bool autoScaled = false;

                if ((this.DomSurfaceChart != null) && (this.DomSurfaceChart.MainCashItemSeries != null))
                {
                    // SCALE_LIMIT and double.MinValue mark the low and high ends as not found;
                    // each end is checked against its own marker below.
                    double minPrice = SCALE_LIMIT;
                    double maxPrice = double.MinValue;

                    if (this.DomSurfaceChart.MainCashItemSeries.Count > 0)
                    {
                        // Scans indices from round(i1 - im), floored at 0 so the loop never starts
                        // negative, up to i1 inclusive.
                        for (var i = (int) Math.Max(Math.Round(this.i1 - this.im), 0); i <= this.i1; i++)
                        {
                            var cacheIndex = this.DomSurfaceChart.MainCashItemSeries.GetIndex(i, ChartCashItemSeriesGetIndexType.Exactly);
                            // Indices outside the historical cache, including negative ones, are
                            // skipped instead of read.
                            if ((cacheIndex >= 0) && (cacheIndex < this.DomSurfaceChart.MainCashItemSeries.CashItem.historicalData.Count))
                            {
                                if (this.DomSurfaceChart.MainCashItemSeries.CashItem.historicalData[cacheIndex, SeekOriginHistory.Begin] is DomSurfaceHistoryItem shortHistoryItem)
                                {
                                    if (shortHistoryItem.Bids is {Length: > 0})
                                    {
                                        // The last bid level and last ask level give the low and
                                        // high ends, so the order of levels in these arrays sets
                                        // the fitted range; null or empty sides add nothing.
                                        minPrice = Math.Min(minPrice, shortHistoryItem.Bids[shortHistoryItem.Bids.Length - 1].Price);
                                    }
                                    if (shortHistoryItem.Asks is {Length: > 0})
                                    {
                                        maxPrice = Math.Max(maxPrice, shortHistoryItem.Asks[shortHistoryItem.Asks.Length - 1].Price);
                                    }
                                }
                            }
                        }
                    }
                    // If either end is still unset, the current book held by the historical data
                    // fills it in using the same last-level rule.
                    if ((Math.Abs(minPrice - SCALE_LIMIT) < double.Epsilon) || (Math.Abs(maxPrice - double.MinValue) < double.Epsilon))
                    {
                        if (this.DomSurfaceChart.MainCashItemSeries.CashItem.historicalData is DomSurfaceHistoricalData historicalData)
                        {
                            if (historicalData.Bids is {Length: > 0})
                            {
                                minPrice = Math.Min(minPrice, historicalData.Bids[historicalData.Bids.Length - 1].Price);
                            }
                            if (historicalData.Asks is {Length: > 0})
                            {
                                maxPrice = Math.Max(maxPrice, historicalData.Asks[historicalData.Asks.Length - 1].Price);
                            }
                        }
                    }
                    // Both ends must be found; with only one side, e.g. bids but no asks, the
                    // range is left to the base AutoFit.
                    if ((Math.Abs(minPrice - SCALE_LIMIT) > double.Epsilon) && (Math.Abs(maxPrice - double.MinValue) > double.Epsilon))
                    {
                        // Total and floating Y ranges get the same bounds, so the shown range
                        // equals the full range.
                        this.FminYTotal = minPrice;
                        this.FmaxYTotal = maxPrice;
                        this.FminFloatY = minPrice;
                        this.FmaxFloatY = maxPrice;

                        autoScaled = true;
                    }
                }

                if (!autoScaled)
                {
                    base.AutoFit();
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and not rethrown, so a failing fit does not reach the
                // caller.
                Core.Instance.Loggers.Log(ex);
            }
        }

		#endregion
	}
}
