namespace TradingPlatform.BusinessLayer.PowerTrades;

/// <summary>The filters of a power-trades search: the zone's time interval and height, the volumes and delta it needs.</summary>
public interface IPowerTradesBaseSettings
{
    PowerTradesFiltrationSide FiltrationSide { get; }
    /// <summary>Seconds a zone may last.</summary>
    int TimeInterval { get; }
    /// <summary>Seconds of trading before a zone's end its volume is compared with.</summary>
    int BasisVolumeInterval { get; }
    double TotalVolume { get; }
    /// <summary>Least and most height of a zone, in ticks.</summary>
    double MinZoneHeight { get; }
    double MaxZoneHeight { get; }
    /// <summary>Least absolute delta, in percent of the zone's volume.</summary>
    double DeltaFilter { get; }
    double BasisRatioFilter { get; }
    double MinTradeVolume { get; }
    double MaxTradeVolume { get; }
    bool FilteringVolumeBySamePrice { get; }
    DeltaCalculationType DeltaCalculationType { get; }
}
