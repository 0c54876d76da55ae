namespace TradingPlatform.BusinessLayer;

/// <summary>The chart's settings of a volume analysis calculation: trade filter, level step, delta side and sessions.</summary>
public partial class VolumeAnalysisCalculationParameters
{
    /// <summary>Trades of a smaller volume are left out (0: none).</summary>
    public double FilteredVolume { get; set; }

    /// <summary>Price levels are merged by this many ticks (1 or less: each tick its own level).</summary>
    public int CustomStep { get; set; } = 1;

    /// <summary>The tick the levels are counted in; 0 or NaN: the symbol's tick size.</summary>
    public double CustomTickSize { get; set; }

    /// <summary>How a trade's side is found: from its aggressor flag, or from the direction of the price.</summary>
    public DeltaCalculationType DeltaCalculationType { get; set; }

    public CumulativeDeltaReset CumulativeDeltaReset { get; set; }

    /// <summary>Only trades in the container's sessions count (null: all trades).</summary>
    public ISessionsContainer SessionsContainer { get; set; }

    public TimeZone TimeZone { get; set; }

    /// <summary>Whether the trades are taken from tick history even where a vendor gives volume analysis itself.</summary>
    public bool ForceUsingTickData { get; set; }
}
