using Newtonsoft.Json;

namespace Bitmex.Api
{
    public class BitmexResponse<TResult>
    {
        public TResult Result { get; internal set; }

        [JsonProperty("error")]
        public string Error { get; internal set; }
        
        /// <summary>
        /// Seconds to wait before retrying, when the last 429 gave one.
        /// </summary>
        public int? RetryAfter { get; internal set; }
        
        /// <summary>
        /// X-RateLimit-Reset - Property type is number (long).
        /// The UNIX time at which the limit resets.
        /// </summary>
        public int? RateLimitReset { get; internal set; }
    }
}
