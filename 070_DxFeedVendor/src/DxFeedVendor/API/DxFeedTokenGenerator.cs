/*
 * Builds a signed token of the form payload.signature, with both parts in URL-safe Base64 without
 * padding. The payload is the comma-joined text of issuer, sessionType, an empty field, the expiry
 * and the issue time in Unix seconds, and the message. The signature is HMAC-SHA256 over the
 * encoded payload's UTF-8 bytes, keyed with the UTF-8 bytes of the secret. The feeds overload
 * first turns the feed list into the message.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace DxFeedVendor.API
{
    internal class DxFeedTokenGenerator
    {
        private static byte[] GetUtf8Bytes(string s)
        {
            return new UTF8Encoding().GetBytes(s);
        }

        private static string ToBase64(string s)
        {
            return ToBase64(encoding.GetBytes(s));
        }
        private static string ToBase64(byte[] bytes)
        {
            // Standard Base64 with the '=' padding trimmed and '+' and '/' mapped to '-' and '_'.
            return Convert.ToBase64String(bytes).TrimEnd('=').Replace('+', '-').Replace('/', '_');
        }

        private static string GenerateUserMessage(string[] feeds)
        {
            // Example: feeds a and b give a new GUID followed by ",a;b", so every token from this
            // overload carries a fresh GUID.
            return $"{Guid.NewGuid()},{string.Join(";", feeds)}";
        }

        private static readonly UTF8Encoding encoding = new();
        public static string GenerateToken(string issuer, string sessionType, string message, string secret, int defaultDays = 1)
        {
            var now = DateTime.UtcNow;
            // The expiry is defaultDays after the current UTC time; both times become Unix seconds
            // through DateTimeOffset.
            var end = now.AddDays(defaultDays);
            var toBeEncoded = $"{issuer},{sessionType},,{new DateTimeOffset(end).ToUnixTimeSeconds()},{new DateTimeOffset(now).ToUnixTimeSeconds()},{message}";
            var signingInput = ToBase64(toBeEncoded);
            using var hmac = new HMACSHA256(GetUtf8Bytes(secret));
            var signature = ToBase64(hmac.ComputeHash(GetUtf8Bytes(signingInput)));
            return signingInput + "." + signature;
        }

        public static string GenerateToken(string issuer, string sessionType, string[] feeds, string secret, int defaultDays = 1)
        {
            return GenerateToken(issuer, sessionType, GenerateUserMessage(feeds), secret, defaultDays);
        }
    }
}
