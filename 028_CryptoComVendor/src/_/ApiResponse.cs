/*
 * Common reply envelope whose success is judged only by the code field.
 */
namespace 넌
{
    using Newtonsoft.Json;

    internal class ApiResponse
    {
        [JsonProperty("id")]
        public long Id { get; set; }

        [JsonProperty("method")]
        public string Method { get; set; }

        [JsonProperty("code")]
        public int Code { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("original")]
        public string OriginalRequest { get; set; }

        public bool IsSuccess => Code == 0;

        /// <summary>
        /// Code starts at -1, so a reply that has no code field reads as failed rather than
        /// successful.
        /// </summary>
        public ApiResponse() => Code = -1;
    }
}
