/*
 * Accumulates trades into one PowerTradesHistoryItem within a fixed price band around the first
 * trade, up to a time limit that the processor checks. Add folds each trade inside the band into
 * volume, high and low, right time, end index, and delta with buy or sell volume. Trades outside
 * the band are ignored, but the zone stays open. With isByVolume set, only trades at the first
 * accepted price count.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Diagnostics;
    using System.Diagnostics.CodeAnalysis;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.PowerTrades;
    using TradingPlatform.BusinessLayer.Utils;

    internal class PowerTradesZone
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private PowerTradesHistoryItem historyItem;
        /// <summary>
        /// The left time in DateTime ticks plus the processor's time interval; the processor closes
        /// the zone once a trade reaches it.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double rightMaxRangeTicks;
        /// <summary>
        /// Positions in the processor's trade buffer of the first trade and the last accepted
        /// trade.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int startIndex;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private int endIndex;

        private readonly bool isByVolume;
        /// <summary>
        /// The band bounds are fixed at construction and do not follow later trades.
        /// </summary>
        private readonly double upperPrice;
        private readonly double lowerPrice;


        public PowerTradesHistoryItem HistoryItem
        {
            get { return this.historyItem; }
            private set { this.historyItem = value; }
        }

        public double RightMaxRangeTicks
        {
            get { return this.rightMaxRangeTicks; }
            private set { this.rightMaxRangeTicks = value; }
        }

        public int StartIndex
        {
            get { return this.startIndex; }
            private set { this.startIndex = value; }
        }

        public int EndIndex
        {
            get { return this.endIndex; }
            private set { this.endIndex = value; }
        }


        /// <summary>
        /// volumeRange receives the processor's time interval in ticks. For example, a first trade
        /// at 100.00 with priceRange 0.75 gives a band of 99.25 to 100.75. The first trade goes
        /// through Add and always qualifies.
        /// </summary>
        public PowerTradesZone(TradeItem item, int startIndex, bool isByVolume, DeltaCalculationType deltaCalculationType, double priceRange = 0, double volumeRange = 0)
        {
            this.HistoryItem = new PowerTradesHistoryItem
            {
                LeftTime = item.Time,
            };

            this.StartIndex = startIndex;
            this.isByVolume = isByVolume;
            this.upperPrice = item.Price + priceRange;
            this.lowerPrice = item.Price - priceRange;
            this.RightMaxRangeTicks = this.HistoryItem.LeftTime.Ticks + volumeRange;

            this.Add(item, startIndex, deltaCalculationType);
        }

        internal void Add(TradeItem item, int index, DeltaCalculationType deltaCalculationType)
        {
            // The band includes both bounds.
            if (this.upperPrice >= item.Price && this.lowerPrice <= item.Price)
            {
                // With isByVolume set, IsSamePrice accepts only the price equal to MaxPrice. Since
                // other prices are rejected, that is the first accepted price.
                if (this.isByVolume == false || this.IsSamePrice(this.HistoryItem, item.Price))
                {
                    this.HistoryItem.CumulativeVolume += item.Volume;

                    this.HistoryItem.MaxPrice = Math.Max(item.Price, this.HistoryItem.MaxPrice);
                    this.HistoryItem.MinPrice = Math.Min(item.Price, this.HistoryItem.MinPrice);

                    this.HistoryItem.RightTime = item.Time;

                    this.EndIndex = index;

                    // Quote mode uses the inferred tick direction; any other mode uses the
                    // aggressor flag. A trade with neither side adds to volume but not to delta,
                    // buy or sell.
                    if (deltaCalculationType == DeltaCalculationType.Quote)
                    {
                        if (item.Direction == TickDirection.UpTick)
                        {
                            this.HistoryItem.Delta += item.Volume;

                            this.HistoryItem.CumulativeBuyVolume += item.Volume;
                        }
                        else if (item.Direction == TickDirection.DownTick)
                        {
                            this.HistoryItem.Delta -= item.Volume;

                            this.HistoryItem.CumulativeSellVolume += item.Volume;
                        }
                    }
                    else
                    {
                        if (item.AggressorFlag == AggressorFlag.Buy)
                        {
                            this.HistoryItem.Delta += item.Volume;

                            this.HistoryItem.CumulativeBuyVolume += item.Volume;
                        }
                        else if (item.AggressorFlag == AggressorFlag.Sell)
                        {
                            this.HistoryItem.Delta -= item.Volume;

                            this.HistoryItem.CumulativeSellVolume += item.Volume;
                        }
                    }
                }
            }
        }

        internal void Release()
        {
            this.HistoryItem = null;
        }

        /// <summary>
        /// Returns true while no trade has been accepted yet (MaxPrice still the sentinel, or
        /// IsNanOrDefault); after that, only an exact price match counts.
        /// </summary>
        private bool IsSamePrice(PowerTradesHistoryItem item, double price)
        {
            if (item.MaxPrice.IsNanOrDefault() || item.MaxPrice == double.MinValue)
            {
                return true;
            }

            return item.MaxPrice == price;
        }
    }
}
