/*
 * HMAC-SHA256 helpers that take a UTF-8 secret and message and return the digest as Base64 or as
 * hex. The hex form comes from BitConverter with the dashes removed, giving 64 upper-case
 * hexadecimal characters.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace BybitV5API.API.RequestBuilders {
    internal class BybitSignGenerator {
        public static string CreateBase64Signature(string secret, string message)
            => Convert.ToBase64String(Hmacsha256(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(message)));

        public static string CreateHexSignature(string secret, string message)
            => BitConverter.ToString(Hmacsha256(Encoding.UTF8.GetBytes(secret), Encoding.UTF8.GetBytes(message)))
                .Replace("-", "");

        private static byte[] Hmacsha256(byte[] keyByte, byte[] messageBytes)
        {
            using var hash = new HMACSHA256(keyByte);
            return hash.ComputeHash(messageBytes);
        }
    }
}
