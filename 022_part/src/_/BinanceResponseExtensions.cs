/*
 * Unwraps a Binance response task synchronously, returning its content, or the type's default
 * value with the error set.
 */
using System.Threading.Tasks;
using BinanceAPI.Clients.Models;
using BinanceAPI.Models;
using TradingPlatform.BusinessLayer;

namespace 낙;

internal static class BinanceResponseExtensions
{
	public static T GetResult<T>(this Task<BinanceResponse<T>> task, out BinanceError error)
	{
		error = null;
		BinanceResponse<T> resultWithoutContextCapturing = task.GetResultWithoutContextCapturing();
		error = resultWithoutContextCapturing.Error;
		if (error != null)
		{
			// Messages found in the vendor error map are replaced in place; empty or unmapped
			// messages stay as they are.
			if (!string.IsNullOrEmpty(error.Message) && VendorConstants.ErrorsMap.TryGetValue(error.Message, out var value))
			{
				error.Message = value;
			}
			return default(T);
		}
		return resultWithoutContextCapturing.Content;
	}
}
