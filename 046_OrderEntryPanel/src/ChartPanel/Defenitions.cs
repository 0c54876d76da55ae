/*
 * Data holders for a level 2 chart: bid and ask volume maps keyed by price, price-ordered book
 * entries, and a timed cache of entries.
 */
namespace ChartPanel
{
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;

    class AggregationLevel2Data
    {
        public int X = 0;

        public Dictionary<double, double> bidDrawData = new();
        public Dictionary<double, double> askDrawData = new();
    }

    public class Level2ChartItem : System.IComparable<Level2ChartItem>
    {
        public double Volume;
        public double Price;
        public int Side;

        /// <summary>
        /// Compares by price alone, so Items must be sorted ascending for Min and Max to read the
        /// list ends.
        /// </summary>
        public int CompareTo(Level2ChartItem other)
        {
            return this.Price.CompareTo(other.Price);
        }

        public Level2ChartItem(double price, double volume, int side)
        {
            this.Volume = volume;
            this.Price = price;
            this.Side = side;
        }
    }

    class OrderFlowSurfaceRendererCacheItem
    {
        /// <summary>
        /// On an empty list Min is double.MaxValue and Max double.MinValue, an inverted range.
        /// </summary>
        public double Min => this.Items.FirstOrDefault()?.Price ?? double.MaxValue;
		public double Max => this.Items.LastOrDefault()?.Price ?? double.MinValue;
        public long Time = 0;
        public List<Level2ChartItem> Items = new();

        public OrderFlowSurfaceRendererCacheItem()
        {
        }
    }
}
