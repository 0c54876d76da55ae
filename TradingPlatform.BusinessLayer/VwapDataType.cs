namespace TradingPlatform.BusinessLayer;

public enum VwapDataType
{
    Trades,
    VolumeBased,
    TimeBased,
}
