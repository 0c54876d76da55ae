namespace BinanceVendor.Common;

using BinanceAPI.Clients.Models;
using BinanceAPI.Models;

/// <summary>
/// The futures and margin trading vendors' names for waiting on a request: 낙.BinanceResponseExtensions.GetResult (the request's content, or its error).
/// </summary>
internal static class ResponseHelper
{
    public static T GetSync<T>(Task<BinanceResponse<T>> task, out BinanceError error) => 낙.BinanceResponseExtensions.GetResult(task, out error);

    public static T Sync<T>(this Task<BinanceResponse<T>> task, out BinanceError error) => 낙.BinanceResponseExtensions.GetResult(task, out error);
}
