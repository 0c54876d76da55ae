using Newtonsoft.Json;

namespace HuobiGlobalFullVendor.Derivatives
{
    /// <summary>
    /// The error of the place order
    /// </summary>
    internal class PlaceOrderError
    {
        /// <summary>
        /// 订单ID
        /// </summary>
        [JsonProperty("order_id_str")]
        public string OrderId { get; set; }

        /// <summary>
        /// Error code, see <see href="https://huobiapi.github.io/docs/usdt_swap/v1/en/#error-code">here</see> for details
        /// </summary>
        [JsonProperty("err_code")]
        public string ErrorCode { get; set; }

        /// <summary>
        /// Error message
        /// </summary>
        [JsonProperty("err_msg")]
        public string ErrorMessage { get; set; }
    }

    /// <summary>
    /// An order placement answer: success is judged only by a non-empty order id, whatever the
    /// Errors array holds.
    /// </summary>
    internal class PlaceOrderResponse
    {
        [JsonProperty("errors")]
        public PlaceOrderError[] Errors { get; set; }

        /// <summary>
        /// The "successes" field is read into a single string.
        /// </summary>
        [JsonProperty("successes")]
        public string OrderId { get; set; }

        public bool IsSuccess => !string.IsNullOrEmpty(OrderId);
    }

    /// <summary>
    /// Answer carrying an order id and the echoed client order id; the client id is a string here
    /// although the request sends it as a number.
    /// </summary>
    internal class OrderIdResponse{
        [JsonProperty("order_id_str")]
        public string OrderId { get; set; }

        [JsonProperty("client_order_id")]
        public string ClientOrderId { get; set; }

        /// <summary>
        /// A missing or empty order id means failure, even if a client order id came back.
        /// </summary>
        public bool IsSuccess => !string.IsNullOrEmpty(OrderId);
    }
}
