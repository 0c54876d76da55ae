using System;

namespace CoinbaseProVendor.API
{
    /// <summary>
    /// Read-only view of the day statistics. CoinbaseDayBarMessage implements it.
    /// </summary>
    public interface ICoinbaseDayBar
    {
        string ProductId { get; }

        DateTime Time { get; }

        /// <summary>
        /// This interval's volume of trades.
        /// </summary>
        double Volume24H { get; }

        /// <summary>
        /// The lowest trade price during this interval.
        /// </summary>
        double Low24H { get; }

        /// <summary>
        /// The highest trade during this period.
        /// </summary>
        double High24H { get; }

        double Open24H { get; }

        /// <summary>
        /// Null when the message has no best bid.
        /// </summary>
        double? BestBid { get; }

        double? BestAsk { get; }

        double Price { get; }

        double LastSize { get; }
    }
}
