/*
 * Converts between platform types and exchange strings. It builds vendor settings for info or
 * trading mode, maps symbol types, time in force and order status, formats and parses numbers with
 * the invariant culture, and translates four strings in both directions. Every mapping falls back
 * to a default value on unknown input, except FromTimeInForce, which throws.
 */
using System;
using System.Globalization;
using HyperliquidVendor;
using TradingPlatform.BusinessLayer;

namespace 낣
{
	internal static class HyperliquidConverter
	{
		public static HyperliquidVendorSettings CreateSettings(bool isMainnet)
		{
			// Both overloads pass the same two extra values, and only the trading overload adds
			// the user and secret.
			return new HyperliquidVendorSettings(a.m.낰(), a.m.낣(), isMainnet);
		}

		public static HyperliquidVendorSettings CreateSettings(string user, string secret, bool isMainnet)
		{
			return new HyperliquidVendorSettings(user, secret, a.m.낰(), a.m.낣(), isMainnet);
		}

		public static SymbolType ToSymbolType(HyperliquidSymbolType symbolType)
		{
			SymbolType result;
			switch (symbolType)
			{
			case HyperliquidSymbolType.Spot:
				result = SymbolType.Crypto;
				break;
			case HyperliquidSymbolType.Perpetual:
				result = SymbolType.Swap;
				break;
			// Any other symbol type maps to the enum's default value instead of throwing.
			default:
				result = default(SymbolType);
				break;
			}
			return result;
		}

		public static string FormatValue(double value)
		{
			// The invariant culture keeps "." as the decimal separator whatever the machine's
			// locale, so 1.5 gives "1.5" and not "1,5".
			return value.ToString(CultureInfo.InvariantCulture);
		}

		public static string FormatAmount(double value)
		{
			return value.ToString(CultureInfo.InvariantCulture);
		}

		public static double ParseDouble(string text, double fallback)
		{
			// Null, empty or unparsable text returns fallback; for example "abc" with fallback 0
			// gives 0.
			if (!double.TryParse(text, CultureInfo.InvariantCulture, out var result))
			{
				return fallback;
			}
			return result;
		}

		/// <summary>
		/// The nullable overload lets a caller pass null as the fallback, so a missing value can be
		/// told apart from zero.
		/// </summary>
		public static double? ParseDouble(string text, double? fallback)
		{
			if (!double.TryParse(text, CultureInfo.InvariantCulture, out var result))
			{
				return fallback;
			}
			return result;
		}

		public static string FromTimeInForce(TimeInForce timeInForce)
		{
			// Only two time-in-force values have an exchange string, and any other value throws.
			return timeInForce switch
			{
				(TimeInForce)3 => a.m.냯(), 
				(TimeInForce)4 => a.m.냬(), 
				_ => throw new Exception(a.m.납()), 
			};
		}

		public static TimeInForce ToTimeInForce(string text)
		{
			// The inverse of FromTimeInForce, except that null, empty or unknown text gives the
			// default TimeInForce instead of throwing.
			return string.IsNullOrEmpty(text) ? default(TimeInForce) : ((!(text == a.m.냯())) ? ((text == a.m.냬()) ? ((TimeInForce)4) : default(TimeInForce)) : ((TimeInForce)3));
		}

		public static OrderStatus ToOrderStatus(string text)
		{
			if (text == a.m.낷())
			{
				return (OrderStatus)1;
			}
			if (text == a.m.냂())
			{
				return (OrderStatus)3;
			}
			if (text == a.m.낤())
			{
				return (OrderStatus)4;
			}
			if (text == a.m.냭())
			{
				return (OrderStatus)5;
			}
			// Status text that matches none of the four strings maps to the default OrderStatus.
			return default(OrderStatus);
		}

		/// <summary>
		/// Two inputs map to themselves and two map to other strings. MapBackward reverses that
		/// pairing, and unknown input in either direction gets the same fallback, which is also one
		/// of the identity cases.
		/// </summary>
		public static string MapForward(string text)
		{
			if (text == a.m.너())
			{
				return a.m.너();
			}
			if (text == a.m.난())
			{
				return a.m.난();
			}
			if (text == a.m.냣())
			{
				return a.m.냤();
			}
			if (text == a.m.넎())
			{
				return a.m.냡();
			}
			return a.m.난();
		}

		public static string MapBackward(string text)
		{
			if (text == a.m.너())
			{
				return a.m.너();
			}
			if (text == a.m.난())
			{
				return a.m.난();
			}
			if (text == a.m.냤())
			{
				return a.m.냣();
			}
			if (text == a.m.냡())
			{
				return a.m.넎();
			}
			return a.m.난();
		}
	}
}
