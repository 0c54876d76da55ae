using Refit;
using SoldeZa.API.Models;

namespace SoldeZa.API
{
    /// <summary>
    /// Public market data; every reply is a <see cref="SoldeZaData"/> with the part it asks for filled.
    /// Signatures from the committed Refit output; routes are this build's own. Times are Unix milliseconds.
    /// </summary>
    public interface ISoldeZaMarketDataApi
    {
        /// <summary>Candles (candleHistory) of the pair; timeframe is the bar length in milliseconds.</summary>
        [Get("/marketdata/{pair}/candles")]
        Task<SoldeZaData> GetHistoricalPricesAsync(string pair, [Query] long timeframe, [Query] long from, [Query] long to, CancellationToken cancellation);

        /// <summary>Latest tick (latestPrices) and 24-hour info (24hInfo) of every pair.</summary>
        [Get("/marketdata/latest")]
        Task<SoldeZaData> GetLatestPricesAsync(CancellationToken cancellation);

        /// <summary>Trades (tickHistory) of the pair since from.</summary>
        [Get("/marketdata/{pair}/trades")]
        Task<SoldeZaData> GetLatestTradesAsync(string pair, [Query] long from, CancellationToken cancellation);

        /// <summary>Full order book (book) of the pair.</summary>
        [Get("/marketdata/{pair}/book")]
        Task<SoldeZaData> GetFullBookAsync(string pair, CancellationToken cancellation);
    }
}
