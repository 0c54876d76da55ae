namespace MarketHeatMapPanel;

/// <summary>
/// Explicit values keep persisted settings stable if members are reordered.
/// </summary>
internal enum MarketHeatMapDataType
{
    Realtime = 0,
    Historical = 1
}
