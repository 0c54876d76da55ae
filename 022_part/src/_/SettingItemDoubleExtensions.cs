/*
 * Formats a double setting's maximum in the current culture, followed by its unit.
 */
using System.Globalization;
using TradingPlatform.BusinessLayer;

namespace 낙;

internal static class SettingItemDoubleExtensions
{
	public static string FormatMaximum(this SettingItemDouble item)
	{
		// DecimalPlaces 2 gives "{0:n2}".
		string format = $"{{0:n{item.DecimalPlaces}}}";
		return string.Format(CultureInfo.CurrentCulture, format, item.Maximum) + " " + item.Dimension;
	}
}
