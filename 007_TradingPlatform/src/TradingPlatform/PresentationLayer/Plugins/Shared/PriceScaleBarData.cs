/*
 * Holds what a price scale draws for one bar: a list of price zones, flags for unfinished auctions
 * at the top and bottom, and a zero level for each end, all freely set by callers.
 */
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Plugins.Shared
{
    internal class PriceScaleBarData
    {
        /// <summary>
        /// Only the reference is readonly; the list is created empty in the constructor, so it is
        /// never null, and callers add the zones.
        /// </summary>
        public readonly List<PriceZone> Zones;

        private bool hasTopUnfinishedAuction;

        public bool HasTopUnfinishedAuction
        {
            get { return hasTopUnfinishedAuction; }
            set { hasTopUnfinishedAuction = value; }
        }

        private bool hasBottomUnfinishedAuction;

        public bool HasBottomUnfinishedAuction
        {
            get { return hasBottomUnfinishedAuction; }
            set { hasBottomUnfinishedAuction = value; }
        }

        private PriceZeroLevel topZero;

        public PriceZeroLevel TopZero
        {
            get { return topZero; }
            set { topZero = value; }
        }

        private PriceZeroLevel bottomZero;

        public PriceZeroLevel BottomZero
        {
            get { return bottomZero; }
            set { bottomZero = value; }
        }

        public PriceScaleBarData()
        {
            Zones = new List<PriceZone>();
        }
    }
}
