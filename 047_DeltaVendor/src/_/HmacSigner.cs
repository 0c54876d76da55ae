/*
 * Computes an HMAC-SHA256 digest of a UTF-8 message keyed with a UTF-8 key and returns it as
 * lowercase hex text. DeltaPrivateRequestBuilder.GetSignature uses it.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace 냶;

internal class HmacSigner
{
	public static string ComputeHmacSha256Hex(string key, string message)
	{
		byte[] bytes = Encoding.UTF8.GetBytes(key);
		byte[] bytes2 = Encoding.UTF8.GetBytes(message);
		// BitConverter.ToString writes each of the 32 hash bytes as two uppercase hex digits
		// joined by hyphens, such as "0A-FF". A replacement then runs on that text, and the result
		// is lowercased.
		return BitConverter.ToString(ComputeHash(bytes, bytes2)).Replace(a.x.냛(), a.x.낦()).ToLowerInvariant();
	}

	/// <summary>
	/// Creates and disposes a new HMAC instance on each call, so no instance is shared between
	/// calls.
	/// </summary>
	private static byte[] ComputeHash(byte[] key, byte[] message)
	{
		using HMACSHA256 hMACSHA = new HMACSHA256(key);
		return hMACSHA.ComputeHash(message);
	}
}
