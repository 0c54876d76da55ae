/*
 * Adds a meta object to the shared order result shape for list responses.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;

    internal class ClientGetListOrderData<T> :
        ClientGetOrderBaseData<T>,
        IClientGetListOrder<T>
    {
        [JsonProperty("meta")]
        public ClientMetaData Meta { get; set; }
    }
}
