namespace 낙;

using BinanceAPI.Clients.Models;
using BinanceAPI.Models;

/// <summary>
/// BinanceResponseExtensions.GetResult under its hidden name: the first commit calls it both as 낙내.낿(task, out error)
/// and as task.낿(out error).
/// </summary>
internal static class 낙내
{
    public static T 낿<T>(this Task<BinanceResponse<T>> task, out BinanceError error) => task.GetResult(out error);
}
