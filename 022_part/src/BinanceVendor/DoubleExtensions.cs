/*
 * Rounds a double to a scale and formats it with that many digits, then appends a separator and
 * the currency.
 */
using System;
using TradingPlatform.BusinessLayer;
using HHH = BinanceVendor.Resources;

namespace BinanceVendor
{
	internal static class DoubleExtensions
	{
		public static string ToString(this double v, string firstCurrency, int priceRoundingScale)
		{
			double roundedPrice = v.RoundTo(priceRoundingScale);
			// Math.Abs keeps the digit count non-negative when the scale is negative.
			return roundedPrice.ToString(HHH.FormatSyntaxForDecimalValue + Math.Abs(priceRoundingScale)) + HHH.CommaSeparator + firstCurrency;
		}
	}
}
