using Newtonsoft.Json;

namespace CryptoComVendor.API.Entities
{
    /// <summary>
    /// Generic wrapper for REST replies that carry a count and an order list.
    /// </summary>
    class CryptoComRestResponse<T>
    {
        [JsonProperty("count")]
        public int Count { get; set; }

        [JsonProperty("order_list")]
        public T[] OrderList { get; set; }
    }

    /// <summary>
    /// Holds the account balances from an account-summary reply.
    /// </summary>
    class UserInfo
    {
        [JsonProperty("accounts")]
        public CryptoComAccountBalance[] Accounts { get; set; }
    }
}
