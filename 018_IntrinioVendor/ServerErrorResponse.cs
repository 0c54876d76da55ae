using Newtonsoft.Json;

namespace IntrinioVendor
{
    /// <summary>The service's error body: {"error": "...", ...}; the vendor shows Error to the user.</summary>
    internal sealed class ServerErrorResponse
    {
        [JsonProperty("error")]
        public string Error { get; set; }
    }
}
