namespace 낙;

using BinanceAPI.Clients.Models;
using BinanceAPI.Models;

/// <summary>BinanceResponseExtensions.GetResult under its hidden name, as the trading side calls it.</summary>
internal static class BinanceResponseJoin
{
    public static T 낿<T>(this Task<BinanceResponse<T>> task, out BinanceError error) => task.GetResult(out error);
}
