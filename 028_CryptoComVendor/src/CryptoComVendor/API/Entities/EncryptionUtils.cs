/*
 * Computes an HMAC-SHA256 signature over UTF-8 encodings of key and message and returns it as
 * text, with each byte formatted by `Helpers.String.ByteFormat`.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace CryptoComVendor.API.Entities
{
    class EncryptionUtils
    {
        public static string SignHmacSHA256(string key, string message)
        {
            return ByteArrayToString(SignHmacSHA256(Encoding.UTF8.GetBytes(key), Encoding.UTF8.GetBytes(message)));
        }

        private static byte[] SignHmacSHA256(byte[] key, byte[] data)
        {
            using (var hmac = new HMACSHA256(key))
            {
                return hmac.ComputeHash(data);
            }
        }

        private static string ByteArrayToString(byte[] ba)
        {
            // Reserves two characters per byte: a 32-byte SHA-256 digest gives a capacity of 64.
            StringBuilder hex = new StringBuilder(ba.Length * 2);
            foreach (byte b in ba)
                hex.AppendFormat(Helpers.String.ByteFormat, b);
            return hex.ToString();
        }
    }
}
