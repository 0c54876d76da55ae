namespace BinanceVendor.Common;

using BinanceAPI.Clients.Models;
using BinanceAPI.Models;

/// <summary>
/// The futures trading vendor's name for waiting on a request: 낙.낙내.낿 (the request's content, or its error).
/// </summary>
internal static class ResponseHelper
{
    public static T GetSync<T>(Task<BinanceResponse<T>> task, out BinanceError error) => 낙.낙내.낿(task, out error);
}
