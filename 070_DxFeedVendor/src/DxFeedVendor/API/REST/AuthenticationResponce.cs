/*
 * Maps the authentication JSON reply: the access token, a reason, a status and, under details, the
 * active subscription codes.
 */
using DxFeedVendor.API.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST
{
    internal class AuthenticationResponce
    {
        [JsonProperty("token")]
        public string AccessToken { get; set; }
        [JsonProperty("reason")]
        public string Reason { get; set; }
        [JsonProperty("status")]
        public string Status { get; set; }
        [JsonProperty("details")]
        public string[] ActiveSubscriptions { get; set; }

        public AuthenticationResponce()
        {
        }

        /// <summary>
        /// True only when the status is exactly "OK", compared case-sensitively; a null status
        /// gives false.
        /// </summary>
        public bool IsOk => this.Status?.Equals("OK", System.StringComparison.InvariantCulture) ?? false;
    }
}
