/*
 * Reads a single-order response whose payload is the rows wrapper; OrderId is the first row's id,
 * or null when anything along the way is missing.
 */
namespace Unbroken.WooXVendor
{
    using System;
    using System.Linq;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    internal class ClientGetOrderData :
        ClientGetOrderBaseData<ClientGetIsolatedOrderData>,
        IClientGetSingleOrder
    {
        public String OrderId
        {
            get
            {
                return this.Result?.Items?.FirstOrDefault()?.OrderId;
            }
        }
    }
}
