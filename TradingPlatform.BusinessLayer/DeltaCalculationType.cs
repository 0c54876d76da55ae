namespace TradingPlatform.BusinessLayer;

/// <summary>How a trade's side (for the delta of volume analysis) is found: from its aggressor flag or from the tick direction.</summary>
public enum DeltaCalculationType
{
    AggressorFlag,
    TickDirection,
    /// <summary>Delta from the volume of each side.</summary>
    Volume = 100,
    /// <summary>Delta from the price of the underlying asset.</summary>
    UnderlyingAssetPrice,
    Percents,
    NoDelta,
    /// <summary>Change given as an absolute price difference.</summary>
    Absolute = 200,
    /// <summary>Delta from each trade on its own (036 sets it on its symbols).</summary>
    INDIVIDUAL = 300,
    /// <summary>Delta as for a derivative: from each trade's aggressor side.</summary>
    Derivative = 400,
}
