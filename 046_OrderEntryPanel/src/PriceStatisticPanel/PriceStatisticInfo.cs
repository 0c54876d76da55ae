/*
 * Pairs a price level with its volume-analysis data and uses the price itself as the unique key.
 */
using System.Globalization;
using TradingPlatform.BusinessLayer;

namespace PriceStatisticPanel
{
    internal class PriceStatisticInfo : IUniqueID
    {
        public double Price { get; }
        public VolumeAnalysisItem VolumeAnalysisItem { get; }

        public PriceStatisticInfo(double price, VolumeAnalysisItem volumeAnalysisItem)
        {
            this.Price = price;
            this.VolumeAnalysisItem = volumeAnalysisItem;
        }

        /// <summary>
        /// Invariant culture keeps the key locale-independent, so 1.5 is always "1.5", never "1,5".
        /// </summary>
        public string UniqueId { get => this.Price.ToString(CultureInfo.InvariantCulture); }
    }
}
