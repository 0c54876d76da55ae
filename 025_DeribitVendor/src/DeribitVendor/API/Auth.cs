namespace DeribitVendor.API
{
    /// <summary>
    /// Reply to an authentication call. The refresh token can obtain a new access token without
    /// sending the credentials again.
    /// </summary>
    internal class Auth
    {
        /// <summary>
        /// Access Token
        /// </summary>
        [Newtonsoft.Json.JsonProperty("access_token")]
        public string AccessToken { get; set; }

        /// <summary>
        /// ExpiresIn is a raw number as sent by the exchange; it is not converted here.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("expires_in")]
        public long ExpiresIn { get; set; }

        /// <summary>
        /// Refresh Token
        /// </summary>
        [Newtonsoft.Json.JsonProperty("refresh_token")]
        public string RefreshToken { get; set; }

        [Newtonsoft.Json.JsonProperty("scope")]
        public string Scope { get; set; }

        /// <summary>
        /// Will be empty if no state was passed in the Authentication Request
        /// </summary>
        [Newtonsoft.Json.JsonProperty("state")]
        public string State { get; set; }

        [Newtonsoft.Json.JsonProperty("token_type")]
        public string TokenType { get; set; }
    }
}
