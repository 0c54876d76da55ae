/*
 * Holds an error's name and message, which Json.NET reads into private setters.
 */
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
    public class BitmexError
    {
        [JsonProperty("name")]
        public string Name { get; private set; }

        [JsonProperty("message")]
        public string Message { get; private set; }
    }
}
