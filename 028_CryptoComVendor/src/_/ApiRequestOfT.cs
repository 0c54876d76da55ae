/*
 * Adds a typed payload that is serialized under the params key.
 */
namespace 냶
{
    using 넌;
    using Newtonsoft.Json;

    internal class ApiRequest<T> : ApiRequest
    {
        [JsonProperty("params")]
        public T Params { get; set; }
    }
}
