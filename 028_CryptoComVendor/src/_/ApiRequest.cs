/*
 * Base JSON request envelope. Each instance gets a process-wide increasing id and a nonce in Unix
 * milliseconds, both taken from the platform clock when it is constructed.
 */
namespace 냶
{
    using System;
    using System.Threading;
    using Newtonsoft.Json;
    using TradingPlatform.BusinessLayer;

    internal class ApiRequest
    {
        [JsonIgnore]
        private static long lastRequestId = 0;

        [JsonProperty("id")]
        public long Id { get; private set; }

        [JsonProperty("method")]
        public string Method { get; set; }

        [JsonProperty("nonce")]
        public long Nonce { get; set; }

        public ApiRequest()
        {
            // Interlocked keeps ids unique across threads, so the first request gets 1, the next
            // 2, and so on.
            this.Id = Interlocked.Increment(ref lastRequestId);
            this.Nonce = new DateTimeOffset(Core.Instance.TimeUtils.DateTimeUtcNow).ToUnixTimeMilliseconds();
        }
    }
}
