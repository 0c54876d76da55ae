/*
 * Produces a lowercase, 0x-prefixed hex HMAC-SHA256 signature. The hex secret, with "0x" removed,
 * is the key, and the message is the SHA-256 hash of the UTF-8 text rather than the text itself.
 */
using System;
using System.Security.Cryptography;
using System.Text;

#nullable disable

namespace QuaroTro.API.Extensions
{
	internal class QuavaBexSignatureGenerator
	{
		private const string HexPrefix = "0x";
		private const string Dash = "-";

		public static string GenerateSignature(string secret, string toSign)
		{
			var secretBytes = Convert.FromHexString(secret.Replace(HexPrefix, string.Empty));
			var toSignBytes = SHA256.HashData(Encoding.UTF8.GetBytes(toSign));
			var hashedSignature = ComputeHmac(secretBytes, toSignBytes);
			// BitConverter gives dash-separated uppercase pairs such as "AB-0F". Removing the
			// dashes and lowercasing turns that into "0xab0f".
			return new StringBuilder().Append(HexPrefix).Append(BitConverter.ToString(hashedSignature)).Replace(Dash, string.Empty).ToString().ToLowerInvariant();
		}

		private static byte[] ComputeHmac(byte[] key, byte[] message)
		{
			using (var hmac = new HMACSHA256(key))
			{
				return hmac.ComputeHash(message);
			}
		}
	}
}
