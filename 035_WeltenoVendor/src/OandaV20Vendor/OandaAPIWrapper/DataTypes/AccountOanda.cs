/*
 * Binds one account entry from a list response: its id and its tags, read from the JSON fields
 * "id" and "tags".
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes
{
    internal sealed class AccountOanda
    {
        [JsonPropertyName("id")]
        public string Id { get; set; }

        [JsonPropertyName("tags")]
        public List<string> Tags { get; set; }
    }
}
