namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>How the symbol's trades count toward delta (aggressor flag, tick direction, …), from its message.</summary>
    public DeltaCalculationType DeltaCalculationType { get; internal set; }

    /// <summary>The trade side a tick direction stands for: an up-tick is a buy, a down-tick a sell, else none.</summary>
    public static AggressorFlag ConvertTickDirection(TickDirection direction) => direction switch
    {
        TickDirection.Up => AggressorFlag.Buy,
        TickDirection.Down => AggressorFlag.Sell,
        _ => AggressorFlag.None,
    };
}
