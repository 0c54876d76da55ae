using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    /// <summary>
    /// Used to display DOM data.
    /// </summary>
    public class MarketDepthDataContainer
    {
        /// <summary>
        /// The type of price (Bid or Ask).
        /// </summary>
        public PriceType PriceType { get; private set; }

        /// <summary>
        /// The price value.
        /// </summary>
        public double Price => this._level2Item?.Price ?? double.NaN;

        /// <summary>
        /// The size value.
        /// </summary>
        public double Size => this._level2Item?.Size ?? double.NaN;

        /// <summary>
        /// The imbalance percentage value.
        /// </summary>
        public double Imbalance => this._level2Item?.ImbalancePercent ?? double.NaN;

        /// <summary>
        /// The cumulative value.
        /// </summary>
        public double Cumulative => this._level2Item?.Cumulative ?? double.NaN;

        /// <summary>
        /// Initializes the DOM data.
        /// </summary>
        /// <param name="level2Item">Level 2 item.</param>
        /// <param name="priceType">The type of price (Bid or Ask).</param>
        internal void Initialize(Level2Item level2Item, PriceType priceType)
        {
            // A null item leaves the earlier item and PriceType in place, so the container keeps
            // showing stale values rather than NaN.
            if (level2Item is null)
                return;

            this._level2Item = level2Item;
            this.PriceType = priceType;
        }

        private Level2Item _level2Item;
    }
}
