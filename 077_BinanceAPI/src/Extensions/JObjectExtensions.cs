/*
 * Lets callers read one value that may sit under any of several keys, returning the first one that
 * gives a usable value.
 */
using System.Globalization;
using Newtonsoft.Json.Linq;

namespace BinanceAPI.Extensions
{
	internal static class JObjectExtensions
	{
		/// <summary>
		/// Keys are tried in the order given; a missing key, an unparsable decimal, an empty
		/// string, or a value equal to defaultValue moves on to the next key. With default 0m and
		/// "a"="0", "b"="2.5", the result is 2.5m.
		/// </summary>
		public static T GetValue<T>(this JObject jObject, T defaultValue, params string[] keys)
		{
			foreach (var key in keys)
			{
				if (jObject[key] is not JToken rawValue)
					continue;

				T result = default;

				if (typeof(T) == typeof(decimal))
				{
					if (!TryParseDecimal<T>(rawValue, out decimal decimalVal))
						continue;
					result = (T)(object)decimalVal;
				}
				else if (typeof(T) == typeof(decimal?))
				{
					if (!TryParseDecimal<T>(rawValue, out decimal decimalVal))
						continue;
					result = (T)(object)decimalVal;
				}
				else if (typeof(T) == typeof(string))
				{
					var stringVal = rawValue.Value<string>();
					if (string.IsNullOrEmpty(stringVal))
						continue;
					result = (T)(object)stringVal;
				}
				else
				{
					result = rawValue.Value<T>();
				}
				if (Equals(result, defaultValue))
					continue;
				return result;
			}
			return defaultValue;
		}

		internal static bool TryParseDecimal<T>(JToken token, out decimal result)
		{
			// Reads the token as text and parses it with the invariant culture, so "1.5e3" becomes
			// 1500.
			return decimal.TryParse(token.Value<string>(), NumberStyles.Float, CultureInfo.InvariantCulture, out result);
		}
	}
}
