namespace 낙;

/// <summary>Position tests.</summary>
internal static class 낙넉
{
    /// <summary>A position is open while it holds an amount.</summary>
    public static bool 낒(BinanceAPI.Models.Trading.BinancePosition position) => position.Amount.GetValueOrDefault() != 0;
}
