/*
 * Base for REST replies, carrying the status field deserialized into the response-status enum.
 */
using DxFeedVendor.API.Models;
using Newtonsoft.Json;

namespace DxFeedVendor.API.REST
{
    internal class DxFeedBaseResponce
    {
        [JsonProperty("status")]
        public DxFeedResponceStatus Status { get; set; }

        public DxFeedBaseResponce()
        {
        }
    }
}
