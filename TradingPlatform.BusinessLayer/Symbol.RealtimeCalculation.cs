namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>Whether the platform may count the symbol's live trades (e.g. into bars' tick counts), from its message.</summary>
    public bool AllowCalculateRealtimeTrades { get; internal set; } = true;

    /// <summary>Whether the platform may count the symbol's live quote ticks, from its message.</summary>
    public bool AllowCalculateRealtimeTicks { get; internal set; } = true;
}
