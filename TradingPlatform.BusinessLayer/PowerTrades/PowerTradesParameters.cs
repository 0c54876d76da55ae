namespace TradingPlatform.BusinessLayer.PowerTrades;

/// <summary>The settings of a power-trades aggregation; CustomTickSize, where set, replaces the symbol's tick size.</summary>
public class PowerTradesParameters : IPowerTradesBaseSettings
{
    public PowerTradesFiltrationSide FiltrationSide { get; set; }
    public int TimeInterval { get; set; } = 10;
    public int BasisVolumeInterval { get; set; } = 300;
    public double TotalVolume { get; set; } = 100;
    public double MinZoneHeight { get; set; }
    public double MaxZoneHeight { get; set; } = 10;
    public double DeltaFilter { get; set; }
    public double BasisRatioFilter { get; set; }
    public double MinTradeVolume { get; set; }
    public double MaxTradeVolume { get; set; } = double.MaxValue;
    public bool FilteringVolumeBySamePrice { get; set; }
    public DeltaCalculationType DeltaCalculationType { get; set; }
    public double? CustomTickSize { get; set; }
}
