namespace TradingPlatform.BusinessLayer;

public enum VwapDataType
{
    Trades,
    VolumeBased,
    TimeBased,
    // the VWAP settings' names
    Tick,
    FromChartWindow,
    FixedDate, // the chart VWAP from a fixed start
}
