/*
 * Declares market data reads for exchange info, the order book, candlesticks, price, full and book
 * tickers, and recent, historical and aggregated trades. Each method takes a request priority and
 * a cancellation token and returns a BinanceResponse, most of them wrapping an array.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceMarketDataClient
	{
		Task<BinanceResponse<BinanceExchangeInfo>> GetExchangeInfoAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Here limit is a required int, unlike the nullable limit on the two trade calls below.
		/// </summary>
		Task<BinanceResponse<BinanceOrderBook>> GetOrderBookAsync(string symbol, int limit, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceBar[]>> GetCandlestickDataAsync(string symbol, string interval, long start, long end, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceSymbolPriceTicker[]>> GetPriceTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceTicker[]>> GetTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceOrderBookTicker[]>> GetBookTickersAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceTrade[]>> GetRecentTradesAsync(string symbol, int? limit, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Same as the recent trades call, plus an optional fromId.
		/// </summary>
		Task<BinanceResponse<BinanceTrade[]>> GetTradesHistoryAsync(string symbol, int? limit, long? fromId, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceAggregatedTrade[]>> GetAggregatedTradesHistoryAsync(BinanceAggregatedTradesQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
