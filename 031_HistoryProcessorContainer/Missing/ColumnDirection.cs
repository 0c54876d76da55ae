// The PointsAndFigures processor's column direction (its callers cast 0 for a rising column, 1 for a falling one).
namespace 냭;

internal enum ColumnDirection
{
    Rising = 0,
    Falling = 1,
}
