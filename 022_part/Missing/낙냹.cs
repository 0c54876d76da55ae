namespace 낙;

using BinanceAPI.Models.Trading;

/// <summary>The order's creation time under its hidden name (BinanceOrderExtensions.GetCreatedTime).</summary>
internal static class 낙냹
{
    public static long 낿(BinanceOrder order) => order.GetCreatedTime();
}
