/*
 * Declares margin account calls for listen tokens, isolated margin symbols and account
 * information, the max borrowable amount, and borrowing and repaying. Each call takes a request
 * priority and a cancellation token.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;
using BinanceAPI.QueryParams;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceMarginTradingClient
	{
		Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Overload that adds a symbol and an isolated flag to the parameterless version above.
		/// </summary>
		Task<BinanceResponse<BinanceListenToken>> CreateListenTokenAsync(string symbol, bool isIsolated, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceIsolatedMarginSymbol[]>> GetAllIsolatedMarginSymbolsAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceIsolatedMarginAccountInformation>> GetIsolatedMarginAccountInformationAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceMaxBorrowable>> GetMaxBorrowableAsync(string asset, string symbol, BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Borrow and repay both return a BinanceTransaction, and each takes its own query
		/// parameter type.
		/// </summary>
		Task<BinanceResponse<BinanceTransaction>> BorrowAsync(BinanceBorrowQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceTransaction>> RepayAsync(BinanceRepayQueryParams queryParams, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
