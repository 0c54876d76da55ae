namespace EmulatorVendor.RandomHistoryGenerator;

/// <summary>A point of the random price path: X is a time in ticks, Y a price.</summary>
internal readonly struct PointDouble
{
    public double X { get; }
    public double Y { get; }

    public PointDouble(double x, double y)
    {
        this.X = x;
        this.Y = y;
    }
}
