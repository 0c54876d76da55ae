/*
 * Maps a user record from JSON: the user id, the IP whitelist, the currency pairs exposed as
 * Symbols, and the tier stored in UserVIPLevel. Arrays missing from the JSON stay null.
 */
namespace GateIOVendor.API.REST.Models
{
    class GateIOVendedById
    {
        [Newtonsoft.Json.JsonProperty("user_id")]
        public long UserId { get; set; }
        [Newtonsoft.Json.JsonProperty("ip_whitelist")]
        public string[] IPWhitelist { get; set; }
        [Newtonsoft.Json.JsonProperty("currency_pairs")]
        public string[] Symbols { get; set; }
        [Newtonsoft.Json.JsonProperty("tier")]
        public long UserVIPLevel { get; set; }
    }
}
