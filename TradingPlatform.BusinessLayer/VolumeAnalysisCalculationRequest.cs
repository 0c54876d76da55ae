namespace TradingPlatform.BusinessLayer;

/// <summary>What a volume-analysis (profile) calculation is asked for: the symbol and range, the price step and the
/// filters (the chart's profile renderers and drawing tools build it).</summary>
public class VolumeAnalysisCalculationRequest
{
    public Symbol Symbol { get; set; }

    public DateTime From { get; set; }

    public DateTime To { get; set; }

    /// <summary>Trades smaller than this volume are left out (0: none).</summary>
    public double FilteredVolume { get; set; }

    /// <summary>Price levels merged by this many ticks (1: each tick).</summary>
    public int CustomStep { get; set; } = 1;

    /// <summary>The tick size the levels are built on (NaN: the symbol's).</summary>
    public double CustomTickSize { get; set; } = double.NaN;

    public DeltaCalculationType DeltaCalculationType { get; set; }

    /// <summary>The sessions the data is taken from (null: all times).</summary>
    public ISessionsContainer SessionsContainer { get; set; }

    /// <summary>Build the price levels, not only the totals.</summary>
    public bool CalculatePriceLevels { get; set; }

    /// <summary>Reload the history even when it is cached.</summary>
    public bool ForceReload { get; set; }

    /// <summary>Build from ticks even when the vendor offers the analysis itself.</summary>
    public bool ForceUsingTickData { get; set; }
}
