/*
 * Holds the result of one power-trades zone: its high and low, cumulative, buy and sell volumes,
 * delta, basis ratio and time span. PowerTradesZone fills it in, and PowerTradesProcessor's
 * filters read it through IPowerTradesHistoryItem. It implements IHistoryItem only thinly: the
 * data slots, volume analysis and price indexer are inert, and the tick accessors map onto
 * LeftTime and RightTime.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Diagnostics;
    using System.Diagnostics.CodeAnalysis;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.PowerTrades;

    internal class PowerTradesHistoryItem : IPowerTradesHistoryItem, ICloneable
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double maxPrice;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double minPrice;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double cumulativeVolume;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double cumulativeBuyVolume;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double cumulativeSellVolume;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double delta;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double basisRatioPercent;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private DateTime leftTime;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private DateTime rightTime;


        public double MaxPrice { get => this.maxPrice; internal set => this.maxPrice = value; }

        public double MinPrice { get => this.minPrice; internal set => this.minPrice = value; }

        public double CumulativeVolume { get => this.cumulativeVolume; internal set => this.cumulativeVolume = value; }

        public double CumulativeBuyVolume { get => this.cumulativeBuyVolume; internal set => this.cumulativeBuyVolume = value; }

        public double CumulativeSellVolume { get => this.cumulativeSellVolume; internal set => this.cumulativeSellVolume = value; }

        public double Delta { get => this.delta; internal set => this.delta = value; }

        /// <summary>
        /// Gives NaN when volume is zero or NaN; otherwise delta as a percentage of volume, rounded
        /// to 2 places. For example, Delta -30 on volume 120 gives -25.
        /// </summary>
        public double DeltaPercent => double.IsNaN(this.CumulativeVolume) || this.CumulativeVolume == 0 ? double.NaN : Math.Round(this.Delta / this.CumulativeVolume * 100, 2);

        public double BasisRatioPercent { get => this.basisRatioPercent; internal set => this.basisRatioPercent = value; }

        public DateTime LeftTime { get => this.leftTime; internal set => this.leftTime = value; }

        public DateTime RightTime { get => this.rightTime; internal set => this.rightTime = value; }

        /// <summary>
        /// The sentinels let the first Math.Max or Math.Min in PowerTradesZone.Add replace them. A
        /// MaxPrice of double.MinValue also marks an item with no trade yet, which IsSamePrice
        /// relies on. BasisRatioPercent stays NaN until the processor computes it.
        /// </summary>
        public PowerTradesHistoryItem()
        {
            this.MaxPrice = double.MinValue;
            this.MinPrice = double.MaxValue;
            this.BasisRatioPercent = double.NaN;
        }

        /// <summary>
        /// Extra data is discarded on set, and TryGetData always reports a miss.
        /// </summary>
        void IHistoryItem.SetData(string key, object value) { }

        bool IHistoryItem.TryGetData<T>(string key, out T value)
        {
            value = default;
            return false;
        }

        /// <summary>
        /// Copies every stored field into a new item; DeltaPercent is derived, so it follows
        /// automatically.
        /// </summary>
        object ICloneable.Clone()
        {
            return new PowerTradesHistoryItem()
            {
                BasisRatioPercent = this.BasisRatioPercent,
                CumulativeVolume = this.CumulativeVolume,
                CumulativeBuyVolume = this.CumulativeBuyVolume,
                CumulativeSellVolume = this.CumulativeSellVolume,
                Delta = this.Delta,
                LeftTime = this.LeftTime,
                MaxPrice = this.MaxPrice,
                MinPrice = this.MinPrice,
                RightTime = this.RightTime,
            };
        }

        DateTime IHistoryItem.TimeLeft => this.LeftTime;

        long IHistoryItem.TicksLeft
        {
            get { return this.LeftTime.Ticks; }
            // Setting ticks always produces a UTC DateTime, whatever Kind the previous value had.
            set { this.LeftTime = new DateTime(value, DateTimeKind.Utc); }
        }

        long IHistoryItem.TicksRight
        {
            get { return this.RightTime.Ticks; }
            set { this.RightTime = new DateTime(value, DateTimeKind.Utc); }
        }

        /// <summary>
        /// There is no volume analysis; the getter returns null and the setter discards its value.
        /// </summary>
        VolumeAnalysisData IHistoryItem.VolumeAnalysisData { get => null; set { } }

        /// <summary>
        /// Every price type reads as NaN, because a zone has no OHLC prices.
        /// </summary>
        double IHistoryItem.this[PriceType candlePrice] => double.NaN;
    }
}
