/*
 * Converts a nullable decimal to double, returning the given default, NaN if none is given, when
 * empty.
 */
using TradingPlatform.BusinessLayer;

namespace BinanceVendor
{
	internal static class DecimalExtensions
	{
		public static double ToDoubleWithNaN(this decimal? d, double defaultValue = double.NaN)
		{
			if (!d.HasValue)
				return defaultValue;
			return (double)d.Value;
		}
	}
}
