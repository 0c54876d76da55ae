/*
 * Base for parsed messages, reading only the JSON type field; subclasses may override Type to fix
 * it.
 */
using CoinbaseProVendor.Models;

namespace CoinbaseProVendor.Base
{
    using Newtonsoft.Json;

    internal class JsonResponse
    {
        private CoinbaseMessageType type;

        
        [JsonProperty("type")]
        public virtual CoinbaseMessageType Type { get => type; set => type = value; }
    }
}
