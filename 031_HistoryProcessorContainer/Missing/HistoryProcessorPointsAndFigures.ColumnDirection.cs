// The PointsAndFigures processor's column direction (its callers cast 0 for a rising column, 1 for a falling one).
namespace HistoryProcessorPointsAndFigures;

internal enum ColumnDirection
{
    Rising = 0,
    Falling = 1,
}
