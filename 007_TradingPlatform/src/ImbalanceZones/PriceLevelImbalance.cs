/*
 * Keeps the per-bar imbalance flags of one price level. The calculator sets them by comparing the
 * level with its neighbours, and the zone generator then reads them.
 */
namespace ImbalanceZones
{
    /// <summary>
    /// Imbalance state of a single price level within a bar.
    /// </summary>
    internal class PriceLevelImbalance
    {
        public bool IsBuyImbalance;
        public bool IsSellImbalance;
        /// <summary>
        /// Position in the sorted imbalance-level list of the ratio that matched, or -1 when none
        /// did.
        /// </summary>
        private int imbalanceBuyColoringLevelIndex;
        private int imbalanceSellColoringLevelIndex;
        public bool IsTopLevel;
        public bool IsBottomLevel;

        public int ImbalanceBuyColoringLevelIndex
        {
            get { return imbalanceBuyColoringLevelIndex; }
            set { imbalanceBuyColoringLevelIndex = value; }
        }

        public int ImbalanceSellColoringLevelIndex
        {
            get { return imbalanceSellColoringLevelIndex; }
            set { imbalanceSellColoringLevelIndex = value; }
        }

        public bool IsTopBottomLevel
        {
            get { return IsBottomLevel || IsTopLevel; }
        }
    }
}
