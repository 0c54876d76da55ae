/*
 * Produces lowercase hex signatures from hex-encoded keys and ASCII text, either as one
 * HMAC-SHA256 or as a nested two-key SHA-256. Both Sign overloads decode their keys with
 * HexToBytes, encode the text with ToBytes, hash, and then return the digest through ToHex.
 */
using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

namespace TradingPlatform.VendorAPI.Deribit
{
	internal static class SignatureHelper
	{
		public static string Sign(string hexKey, string data)
		{
			return ToHex(HmacSha256(HexToBytes(hexKey), ToBytes(data)));
		}

		public static string Sign(string hexFirst, string hexSecond, string data)
		{
			return ToHex(DoubleHash(HexToBytes(hexFirst), HexToBytes(hexSecond), ToBytes(data)));
		}

		public static byte[] HmacSha256(byte[] key, byte[] data)
		{
			return new HMACSHA256(key).ComputeHash(data);
		}

		/// <summary>
		/// Computes SHA256(second + SHA256(first + data)) using plain byte concatenation. For a
		/// 32-byte first key and 10 bytes of data, the inner buffer is 42 bytes and the outer
		/// buffer is 32 + 32 = 64 bytes.
		/// </summary>
		public static byte[] DoubleHash(byte[] first, byte[] second, byte[] data)
		{
			var sha256 = SHA256.Create();
			var inner = new byte[first.Length + data.Length];
			Buffer.BlockCopy(first, 0, inner, 0, first.Length);
			Buffer.BlockCopy(data, 0, inner, first.Length, data.Length);
			var innerHash = sha256.ComputeHash(inner);

			var outer = new byte[second.Length + innerHash.Length];
			Buffer.BlockCopy(second, 0, outer, 0, second.Length);
			Buffer.BlockCopy(innerHash, 0, outer, second.Length, innerHash.Length);
			return sha256.ComputeHash(outer);
		}

		public static byte[] ToBytes(string text)
		{
			return new ASCIIEncoding().GetBytes(text);
		}

		public static string ToHex(byte[] bytes)
		{
			// BitConverter yields text such as "0A-FF", which becomes "0aff".
			return BitConverter.ToString(bytes).Replace("-", string.Empty).ToLower();
		}

		public static string ToHexString(string text)
		{
			return ToHex(ToBytes(text));
		}

		public static byte[] HexToBytes(string hex)
		{
			// Reads two characters per byte, so an odd-length string ignores its last character,
			// and a non-hex pair throws from byte.Parse.
			var result = new byte[hex.Length / 2];
			for (int i = 0; i < result.Length; i++)
				result[i] = byte.Parse(hex.Substring(i * 2, 2), NumberStyles.HexNumber);
			return result;
		}
	}
}
