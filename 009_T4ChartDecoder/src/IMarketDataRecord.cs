using System;

namespace T4ChartDecoder
{
    /// <summary>
    /// Represents a market data record with common properties.
    /// </summary>
    public interface IMarketDataRecord
    {
        /// <summary>
        /// Gets the market identifier.
        /// </summary>
        string MarketId { get; }

        /// <summary>
        /// Gets the timestamp of the record.
        /// </summary>
        DateTime Timestamp { get; }

        /// <summary>
        /// Gets the trade date.
        /// </summary>
        DateTime TradeDate { get; }
    }
}
