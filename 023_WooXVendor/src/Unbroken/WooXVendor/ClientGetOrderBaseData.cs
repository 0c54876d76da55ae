/*
 * Base shape for responses whose payload may sit under rows, data, holding or application. Result
 * returns the first non-null of these in that order, or null when all are missing.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;

    internal class ClientGetOrderBaseData<T>:
        ClientResultData
    {
        [JsonProperty("rows")]
        internal T Items;

        [JsonProperty("data")]
        internal T Data;

        [JsonProperty("holding")]
        internal T Holdings;

        [JsonProperty("application")]
        internal T Application;

        public virtual T Result
        {
            get
            {
                return
                    this.Items ??
                    this.Data ??
                    this.Holdings ??
                    this.Application;
            }
        }
    }
}
