/// <summary>A number rounded to a power of ten (RoundTo(-4): to 0.0001), as the futures account worker shows totals.</summary>
internal static class DoubleRounding
{
    public static double RoundTo(this double value, int powerOfTen)
        => powerOfTen <= 0 ? Math.Round(value, -powerOfTen, MidpointRounding.AwayFromZero) : Math.Round(value / Math.Pow(10, powerOfTen), MidpointRounding.AwayFromZero) * Math.Pow(10, powerOfTen);
}
