/*
 * Reads a place-order response, adding the order_id value to the shared success and error fields.
 */
namespace Unbroken.WooXVendor
{
    using System;

    using Newtonsoft.Json;

    internal class ClientPlaceOrderData :
        ClientResultData,
        IClientGetSingleOrder
    {
        [JsonProperty("order_id")]
        public String OrderId { get; set; }
    }
}
