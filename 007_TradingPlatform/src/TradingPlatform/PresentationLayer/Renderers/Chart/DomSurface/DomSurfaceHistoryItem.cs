/*
 * Tick history item for the DOM surface. It adds the last trade's price and size, the aggressor,
 * the tick direction and the bid and ask arrays to the base tick item.
 */
#region Imports
using TradingPlatform.BusinessLayer;
#endregion

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
    public class DomSurfaceHistoryItem : HistoryItemTick
    {
        private double _Last;
        private double _LastSize;
        /// <summary>
        /// Starts as NotSet, so in aggregation an item without trade data counts as selling unless
        /// its tick direction is Up.
        /// </summary>
        private AggressorFlag _Aggressor = AggressorFlag.NotSet;
        private TickDirection _LastTickDirection;

        /// <summary>
        /// Init-only flag, set on the item that Compress appends after the newest real item.
        /// </summary>
        public bool Gap { get; init; } = false;

        /// <summary>
        /// Serves PriceType.Last from the Last property and leaves every other price type to the
        /// base item.
        /// </summary>
        public override double this[TradingPlatform.BusinessLayer.PriceType priceType]
        {
            get
            {
                switch (priceType)
                {
                    case PriceType.Last:
                        return Last;

                    default:
                        return base[priceType];
                }
            }
        }

        public double Last
        {
            get => _Last;
            set => _Last = value;
        }

        public double LastSize
        {
            get => _LastSize;
            set => _LastSize = value;
        }

        public AggressorFlag Aggressor
        {
            get => _Aggressor;
            set => _Aggressor = value;
        }

        public TickDirection LastTickDirection
        {
            get => _LastTickDirection;
            set => _LastTickDirection = value;
        }

        private DomSurfaceHistoryItemBidAskItem[] _Bids;
        public DomSurfaceHistoryItemBidAskItem[] Bids
        {
            get => _Bids;
            set => _Bids = value;
        }

        private DomSurfaceHistoryItemBidAskItem[] _Asks;
        public DomSurfaceHistoryItemBidAskItem[] Asks
        {
            get => _Asks;
            set => _Asks = value;
        }
    }
}
