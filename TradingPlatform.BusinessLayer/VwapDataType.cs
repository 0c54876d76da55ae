namespace TradingPlatform.BusinessLayer;

public enum VwapDataType
{
    Trades,
    VolumeBased,
    TimeBased,
    FixedDate, // the chart VWAP from a fixed start (h/chartE)
}
