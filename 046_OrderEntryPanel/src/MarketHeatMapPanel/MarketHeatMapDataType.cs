namespace MarketHeatMapPanel;

/// <summary>
/// Explicit values keep persisted settings stable if members are reordered.
/// </summary>
internal enum MarketHeatMapDataType
{
    Realtime = 0,
    Live = Realtime, // the name the cells and their data container read it under
    Historical = 1
}
