namespace DeltaVendor.Common;

/// <summary>The side that took liquidity in a public trade.</summary>
internal enum TradeSide
{
    Unspecified,
    Buy,
    Sell,
}
