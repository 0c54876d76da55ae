/*
 * Produces request signatures as Base64-encoded HMAC-SHA256 digests, with the UTF-8 secret as key
 * and a UTF-8 payload as data. Each Sign overload that takes a timestamp builds the payload from
 * the timestamp, the HTTP method name, the path with query and then the body when it is non-empty.
 * It hands that payload to the two-argument Sign, which hashes it through ComputeHash.
 */
using System;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;

namespace KuCoinVendor.API.SpotExchange.Models
{
    internal class RequestSigner
    {
        // https://docs.kucoin.com/#authentication-2
        public static string Sign(string secret, string payload)
        {
            return Convert.ToBase64String(
                ComputeHash(
                    Encoding.UTF8.GetBytes(
                        secret),
                    Encoding.UTF8.GetBytes(
                        payload)));
        }

        // https://docs.kucoin.com/#signing-a-message
        public static string Sign(string secret, long timestamp, Uri uri)
        {
            // Only PathAndQuery is signed, not host or scheme: timestamp 1000 with /api/x?a=1
            // gives the payload "1000GET/api/x?a=1".
            var payload = new StringBuilder()
                .Append(timestamp)
                .Append(HttpMethod.Get.ToString())
                .Append(uri.PathAndQuery);

            return Sign(secret,
                payload.ToString());
        }

        /// <summary>
        /// The method in the payload is fixed to POST; the HttpMethod overload covers other verbs.
        /// </summary>
        public static string Sign(string secret, long timestamp, string body, Uri uri)
        {
            var payload = new StringBuilder()
                .Append(timestamp)
                .Append(HttpMethod.Post.ToString())
                .Append(uri.PathAndQuery);

            if (!string.IsNullOrEmpty(body))
            {
                payload.Append(body);
            }

            return Sign(secret,
                payload.ToString());
        }

        public static string Sign(string secret, long timestamp, HttpMethod method, Uri uri, string body)
        {
            var payload = new StringBuilder()
                .Append(timestamp)
                .Append(method.ToString())
                .Append(uri.PathAndQuery);

            if (!string.IsNullOrEmpty(body))
            {
                payload.Append(body);
            }

            return Sign(secret,
                payload.ToString());
        }

        // https://docs.kucoin.com/#signing-a-message
        private static byte[] ComputeHash(byte[] key, byte[] data)
        {
            // A new HMACSHA256 is created and disposed on each call, so calls share no hasher
            // state.
            using (var hmac = new HMACSHA256(key))
            {
                return hmac.ComputeHash(data);
            }
        }
    }
}
