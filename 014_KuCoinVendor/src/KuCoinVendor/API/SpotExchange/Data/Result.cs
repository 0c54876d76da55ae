/*
 * Wraps a typed "data" payload together with the code and message fields inherited from Error.
 */
using Newtonsoft.Json;

namespace KuCoinVendor.API.SpotExchange.Data
{
    using global::KuCoinVendor.API.SpotExchange.Models;

    class Result<T> : Error
    {
        T data;

        [JsonProperty("data")]
        public T Data
        {
            get { return data; }
            set { data = value; }
        }
    }
}
