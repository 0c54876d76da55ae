namespace 낙;

/// <summary>Numbers the exchange may leave out (written from the margin message factory's calls).</summary>
internal static class 낙낼
{
    /// <summary>The value as a double, or the fallback when there is none.</summary>
    public static double 낿(decimal? value, double fallback) => value.HasValue ? (double)value.Value : fallback;
}
