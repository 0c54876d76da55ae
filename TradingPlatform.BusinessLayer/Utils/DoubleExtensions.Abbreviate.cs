using System.Globalization;

namespace TradingPlatform.BusinessLayer.Utils
{
    public static partial class DoubleExtensions
    {
        /// <summary>
        /// The value with the given decimals; abbreviated, large values are shown in thousands (K), millions (M) or
        /// billions (B) with up to two decimals (1 234 567 → "1.23M"). The chart's info window counts (called by class
        /// name, not as an extension: DoubleFormatExtensions.Format(this double, int, bool) is the extension form).
        /// </summary>
        public static string Format(double value, int digits, bool abbreviate)
        {
            if (double.IsNaN(value))
                return string.Empty;
            if (abbreviate)
            {
                double abs = Math.Abs(value);
                if (abs >= 1e9)
                    return (value / 1e9).ToString("0.##", CultureInfo.CurrentCulture) + "B";
                if (abs >= 1e6)
                    return (value / 1e6).ToString("0.##", CultureInfo.CurrentCulture) + "M";
                if (abs >= 1e3)
                    return (value / 1e3).ToString("0.##", CultureInfo.CurrentCulture) + "K";
            }
            return value.ToString("F" + Math.Max(0, digits), CultureInfo.CurrentCulture);
        }
    }
}
