namespace 냬
{
    /// <summary>
    /// The side of a futures position (PositionData.Side): the first member for a long (quantity above zero), the
    /// second for a short or flat one.
    /// </summary>
    internal enum PositionSide
    {
        넊낮,
        냃낿
    }
}
