namespace TradingPlatform.BusinessLayer;

public enum VwapDataType
{
    Trades,
    VolumeBased,
    TimeBased,
    // the VWAP settings' names (h/chartA)
    Tick,
    FromChartWindow,
    FixedDate, // the chart VWAP from a fixed start (h/chartE)
}
