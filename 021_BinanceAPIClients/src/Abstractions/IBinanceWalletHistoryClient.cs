/*
 * Declares two history reads over a from and to range of long values, one for deposits and one for
 * withdrawals, each returning an array.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.Trading;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceWalletHistoryClient
	{
		Task<BinanceResponse<BinanceDeposit[]>> GetDepositHistoryAsync(long from, long to, BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceWithdraw[]>> GetWithdrawHistoryAsync(long from, long to, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
