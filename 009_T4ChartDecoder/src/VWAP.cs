using System;
using T4;

namespace T4ChartDecoder
{
    /// <summary>
    /// Represents a VWAP (Volume Weighted Average Price) update record.
    /// </summary>
    public sealed class VWAP : IMarketDataRecord
    {
        /// <summary>
        /// Gets the market identifier for this VWAP calculation.
        /// </summary>
        public string MarketId { get; init; } = string.Empty;

        /// <summary>
        /// Gets the trade date.
        /// </summary>
        public DateTime TradeDate { get; init; }

        /// <summary>
        /// Gets the VWAP timestamp.
        /// </summary>
        DateTime IMarketDataRecord.Timestamp => Time;

        /// <summary>
        /// Gets the VWAP calculation time.
        /// </summary>
        public DateTime Time { get; init; }

        /// <summary>
        /// Gets the calculated VWAP price.
        /// </summary>
        public Price VWAPPrice { get; init; }
    }
}
