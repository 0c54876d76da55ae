/*
 * Order placement result that counts as successful when Message is null, empty or equal to the
 * value returned by o.냹().
 */
namespace 넌
{
    using a;
    using Newtonsoft.Json;

    internal class OrderResult
    {
        const string OK_MSG = "NO_ERROR";

        [JsonProperty("order_id")]
        public string OrderId { get; set; }

        [JsonProperty("client_oid")]
        public string ClientOrderId { get; set; }

        public string Message { get; internal set; }

        public bool IsSuccess => string.IsNullOrEmpty(Message) || Message == o.냹();
    }
}
