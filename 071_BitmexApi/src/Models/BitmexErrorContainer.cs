/*
 * Maps an error response to text, preferring the nested error's message and falling back to the
 * flat errmsg string.
 */
using Newtonsoft.Json;

namespace Bitmex.Api.Models
{
    public class BitmexErrorContainer
    {
        [JsonProperty(PropertyName = "error")]
        public BitmexError BitmexError { get; private set; }

        [JsonProperty(PropertyName = "errmsg")]
        public string ErrorMessage { get; private set; }

        public string ErrorText => this.BitmexError?.Message ?? this.ErrorMessage;
    }
}
