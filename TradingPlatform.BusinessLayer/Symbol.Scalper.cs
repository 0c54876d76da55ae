using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>A value in points (price units) with the symbol's precision and a unit after it (the ladder's position info).</summary>
    public string GetFormattedPoints(double points, string unit)
        => $"{Math.Round(points, this.Precision).ToString("0.########", CultureInfo.InvariantCulture)} {unit}".TrimEnd();
}
