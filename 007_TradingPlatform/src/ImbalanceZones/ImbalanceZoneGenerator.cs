using System.Linq;

namespace ImbalanceZones
{
    /// <summary>
    /// Implements a zone generation algorithm for real-time data streams.
    /// Identifies price zones based on ratio conditions and manages their lifecycle.
    /// </summary>
    internal class ImbalanceZoneGenerator
    {
        /// <summary>
        /// Zero or a negative value never equals a positive level count, so no zone is ever added
        /// to Zones.
        /// </summary>
        private int requiredLevelsCount = 0;

        /// <summary>
        /// Zones holds references to the live buy and sell zones, so later levels keep widening
        /// TopPrice of a zone already added.
        /// </summary>
        private System.Collections.Generic.List<ImbalanceZone> zones = null;
        private ImbalanceZone buyZone = null;
        private int buyLevelsCount = 0;

        private ImbalanceZone sellZone = null;
        private int sellLevelsCount = 0;
        /// <summary>
        /// Colouring indexes seen in the current run; cleared on reset so Max() only covers one
        /// zone.
        /// </summary>
        private readonly System.Collections.Generic.List<int> buyColoringIndexes;
        private readonly System.Collections.Generic.List<int> sellColoringIndexes;

        public System.Collections.Generic.List<ImbalanceZone> Zones
        {
            get { return zones; }
            private set { zones = value; }
        }

        /// <summary>
        /// Initializes a new zone generator instance.
        /// </summary>
        /// <param name="imbalanceZonesCount">Number of Imbalance levels required to form a zone</param>
        public ImbalanceZoneGenerator(int imbalanceZonesCount)
        {
            requiredLevelsCount = imbalanceZonesCount;
            Zones = new System.Collections.Generic.List<ImbalanceZone>();
            buyColoringIndexes = new System.Collections.Generic.List<int>();
            sellColoringIndexes = new System.Collections.Generic.List<int>();
        }

        /// <summary>
        /// Processes a price level and updates zone state.
        /// Designed for real-time bar-by-bar processing where price levels arrive sequentially.
        /// </summary>
        /// <param name="priceLevel">Imbalance state of the current price level</param>
        /// <param name="price">Price of the current price level</param>
        /// <param name="time">Left time of the bar</param>
        public void Process(PriceLevelImbalance priceLevel, double price, long time)
        {
            // Level without imbalance ends both zones
            if (!priceLevel.IsBuyImbalance && !priceLevel.IsSellImbalance)
            {
                // Any level with neither imbalance ends both runs, so a zone needs unbroken
                // consecutive levels.
                Reset(true, true);
                return;
            }

            // A level can carry both flags; each side is handled on its own and neither resets the
            // other.
            if (priceLevel.IsSellImbalance)
            {
                // Handle ask-dominant level
                if (buyZone != null && !priceLevel.IsBuyImbalance)
                {
                    // A sell-only level ends the buy run, but a level flagged both ways keeps it
                    // going.
                    Reset(true, false);
                }

                // Keep the strongest imbalance level of the zone
                if (sellZone != null && sellZone.ImbalanceColoringIndex != priceLevel.ImbalanceSellColoringLevelIndex)
                {
                    // Index j comes from SortedImbalanceLevels, so the largest index is the
                    // strongest level, e.g. indexes 0, 2, 1 give 2.
                    sellColoringIndexes.Add(priceLevel.ImbalanceSellColoringLevelIndex);
                    sellZone.ImbalanceColoringIndex = sellColoringIndexes.Max();
                }

                // Creation comes after the index update so the first level isn't added to the
                // index list twice.
                if (sellZone == null)
                {
                    sellZone = new ImbalanceZone()
                    {
                        Type = ImbalanceZoneType.Sell,
                        LeftTime = time,
                        BottomPrice = price,
                        ImbalanceColoringIndex = priceLevel.ImbalanceSellColoringLevelIndex,
                    };
                    sellColoringIndexes.Add(priceLevel.ImbalanceSellColoringLevelIndex);
                }

                // Prices arrive in ascending order, so BottomPrice stays at the first level and
                // TopPrice follows the latest one.
                sellZone.TopPrice = price;
                sellLevelsCount++;
            }

            if (priceLevel.IsBuyImbalance)
            {
                // Handle bid-dominant level
                if (sellZone != null && !priceLevel.IsSellImbalance)
                {
                    Reset(false, true);
                }

                // Keep the strongest imbalance level of the zone
                if (buyZone != null && buyZone.ImbalanceColoringIndex != priceLevel.ImbalanceBuyColoringLevelIndex)
                {
                    buyColoringIndexes.Add(priceLevel.ImbalanceBuyColoringLevelIndex);
                    buyZone.ImbalanceColoringIndex = buyColoringIndexes.Max();
                }

                if (buyZone == null)
                {
                    buyZone = new ImbalanceZone()
                    {
                        Type = ImbalanceZoneType.Buy,
                        LeftTime = time,
                        BottomPrice = price,
                        ImbalanceColoringIndex = priceLevel.ImbalanceBuyColoringLevelIndex,
                    };

                    buyColoringIndexes.Add(priceLevel.ImbalanceBuyColoringLevelIndex);
                }

                buyZone.TopPrice = price;
                buyLevelsCount++;
            }

            // Check if zone requirements are met
            if (buyZone != null && buyLevelsCount == requiredLevelsCount)
            {
                buyZone.TopPrice = price;
                Zones.Add(buyZone);
            }

            if (sellZone != null && sellLevelsCount == requiredLevelsCount)
            {
                sellZone.TopPrice = price;
                Zones.Add(sellZone);
            }
        }

        /// <summary>
        /// Resets zone generation state, clearing counters and zone references.
        /// Called when the current zone cannot be continued.
        /// </summary>
        /// <param name="resetBuy">If true, resets buy-side zone state</param>
        /// <param name="resetSell">If true, resets sell-side zone state</param>
        private void Reset(bool resetBuy, bool resetSell)
        {
            // Resetting one side leaves the other side's run and counters as they are.
            if (resetBuy)
            {
                buyLevelsCount = 0;
                buyZone = null;
                buyColoringIndexes.Clear();
            }

            if (resetSell)
            {
                sellLevelsCount = 0;
                sellZone = null;
                sellColoringIndexes.Clear();
            }
        }
    }
}
