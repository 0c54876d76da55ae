/*
 * Wraps an order response's rows array, where each row keeps only its order id.
 */
namespace Unbroken.WooXVendor
{
    using Newtonsoft.Json;
    using System;

    internal class ClientGetIsolatedOrderData
    {
        [JsonProperty("rows")]
        public ClientGetIsolatedOrderItemData[] Items { get; set; }

        internal class ClientGetIsolatedOrderItemData
        {
            [JsonProperty("orderId")]
            public String OrderId { get; set; }
        }
    }
}
