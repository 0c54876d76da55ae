/*
 * Declares reads of asset indices and the multi-assets mode, plus a call that changes that mode.
 */
using BinanceAPI.Clients.Models;
using BinanceAPI.Clients.Models.ApiLimits;
using BinanceAPI.Models.MarketData;
using BinanceAPI.Models.Trading;

namespace BinanceAPI.Clients.Abstractions
{
	public interface IBinanceMultiAssetClient
	{
		Task<BinanceResponse<BinanceAssetIndex[]>> GetAssetIndicesAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		Task<BinanceResponse<BinanceMultiAssetsMode>> GetMultiAssetsModeAsync(BinanceRequestPriority priority, CancellationToken cancellation);
		/// <summary>
		/// Takes the desired mode as a bool and returns a plain BinanceResult.
		/// </summary>
		Task<BinanceResponse<BinanceResult>> ChangeMultiAssetsModeAsync(bool isMultiAssetsModeEnabled, BinanceRequestPriority priority, CancellationToken cancellation);
	}
}
