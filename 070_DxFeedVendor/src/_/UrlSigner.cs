/*
 * Builds signed tokens: Sign joins host, resource path, expiry and start times in Unix seconds and
 * the data with fixed separators, Base64Url-encodes that payload, and appends a Base64Url
 * HMAC-SHA256 of the payload keyed with the secret's UTF-8 bytes.
 */
using System.Text;

namespace 냡
{
	internal class UrlSigner
	{
		private static byte[] GetBytes(string s)
		{
			return new UTF8Encoding().GetBytes(s);
		}

		private static String Base64UrlEncode(string input)
		{
			return Base64UrlEncode(Utf8Encoding.GetBytes(input));
		}

		private static string Base64UrlEncode(byte[] input)
		{
			// Base64Url form: standard Base64 with the '=' padding dropped, '+' turned to '-' and
			// '/' to '_'.
			return Convert.ToBase64String(input).TrimEnd('=').Replace('+', '-').Replace('/', '_');
		}

		private static String JoinValues(String[] values)
		{
			// A new GUID leads the joined values, so signing the same values twice gives different
			// tokens.
			return $"{Guid.NewGuid()}{JSCStr.From(5563).O1()}{string.Join(JSCStr.From(20011).O1(), values)}";
		}

		public static string Sign(string host, string resourcePath, string data, string secret, int expirationDays = 1)
		{
			var startTime = DateTime.UtcNow;
			var endTime = startTime.AddDays(expirationDays);

			long timeStart = new DateTimeOffset(startTime).ToUnixTimeSeconds();
			long timeEnd = new DateTimeOffset(endTime).ToUnixTimeSeconds();

			String payloadString = Base64UrlEncode($"{host}{JSCStr.From(5563).O1()}{resourcePath}{JSCStr.From(18514).O1()}{timeEnd}{JSCStr.From(5563).O1()}{timeStart}{JSCStr.From(5563).O1()}{data}");
			using var sha256 = new System.Security.Cryptography.HMACSHA256(GetBytes(secret));
			String sign = Base64UrlEncode(sha256.ComputeHash(GetBytes(payloadString)));

			return $"{payloadString}{JSCStr.From(22381).O1()}{sign}";
		}

		public static string Sign(string host, string resourcePath, string[] values, string secret, int expirationDays = 1)
		{
			return Sign(host, resourcePath, JoinValues(values), secret, expirationDays);
		}

		private static readonly UTF8Encoding Utf8Encoding = new UTF8Encoding();
	}
}
