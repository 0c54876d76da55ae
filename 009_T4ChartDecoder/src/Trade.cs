using System;
using T4;

namespace T4ChartDecoder
{
    /// <summary>
    /// Represents a single trade record from T4 chart data.
    /// </summary>
    public sealed class Trade : IMarketDataRecord
    {
        /// <summary>
        /// Gets the market identifier for this trade.
        /// </summary>
        public string MarketId { get; init; } = string.Empty;

        /// <summary>
        /// Gets the trade date.
        /// </summary>
        public DateTime TradeDate { get; init; }

        /// <summary>
        /// Gets the trade timestamp.
        /// </summary>
        DateTime IMarketDataRecord.Timestamp => Time;

        /// <summary>
        /// Gets the trade time.
        /// </summary>
        public DateTime Time { get; init; }

        /// <summary>
        /// Gets the trade price.
        /// </summary>
        public Price Price { get; init; }

        /// <summary>
        /// Gets the trade volume (number of contracts/shares).
        /// </summary>
        public int Volume { get; init; }

        /// <summary>
        /// Gets the market side.
        /// </summary>
        public BidOffer Side { get; init; }
    }
}
