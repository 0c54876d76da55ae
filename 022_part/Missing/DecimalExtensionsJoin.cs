namespace 낙;

/// <summary>DecimalExtensions.ToDoubleWithNaN under its hidden name, as the portfolio-margin account worker calls it.</summary>
internal static class DecimalExtensionsJoin
{
    public static double 낿(this decimal? value, double defaultValue) => global::BinanceVendor.DecimalExtensions.ToDoubleWithNaN(value, defaultValue);
}
