/*
 * A mutable record of one trade, passed from the history processor into PowerTradesProcessor and
 * PowerTradesZone. AggressorFlag comes from the source data, while the processor fills in
 * Direction from price changes. The buffer holds these objects by reference, so later replays and
 * zones see the direction set on them.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.Diagnostics;
    using System.Diagnostics.CodeAnalysis;
    using TradingPlatform.BusinessLayer;

    internal class TradeItem
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double price;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private DateTime time;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private double volume;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private TickDirection direction;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private AggressorFlag aggressorFlag;

        public double Price { get => this.price; internal set => this.price = value; }

        public DateTime Time { get => this.time; internal set => this.time = value; }

        public double Volume { get => this.volume; internal set => this.volume = value; }

        public TickDirection Direction { get => this.direction; internal set => this.direction = value; }

        public AggressorFlag AggressorFlag { get => this.aggressorFlag; internal set => this.aggressorFlag = value; }
    }
}
