/*
 * Forms the hierarchy MessageAccountConverter deserializes into: an empty root type, an error
 * message, and an event base carrying the event name that selects the order model. The JSON names
 * here are what the converter's case-insensitive property checks match.
 */
using System;
using System.Text.Json.Serialization;

namespace ElraZo.WebSocketApi.Account
{
    #region Base
    public abstract class MessageAccountBase
    {
    }

    /// <summary>
    /// Returned whenever the incoming object has an "error" property, whatever else it contains.
    /// </summary>
    public sealed class MessageAccountError : MessageAccountBase
    {
        #region Properties
        [JsonPropertyName("error")]
        public string Error { get; set; }
        #endregion
    }

    public abstract class MessageAccountEventBase : MessageAccountBase
    {
        #region Properties
        [JsonPropertyName("event")]
        public string Event { get; set; }
        #endregion
    }
    #endregion

    #region Order
    /// <summary>
    /// Order update. The price and quantity floats are read only from JSON numbers, and the two
    /// dates must be in a form System.Text.Json parses as DateTime; otherwise the converter logs
    /// the error and returns null.
    /// </summary>
    public sealed class MessageAccountEventOrder : MessageAccountEventBase
    {
        #region Properties
        [JsonPropertyName("id")]
        public int Id { get; set; }

        /// <summary>
        /// Unlike id, which must be a JSON number, parent_id is kept as a string.
        /// </summary>
        [JsonPropertyName("parent_id")]
        public string ParentId { get; set; }

        [JsonPropertyName("status")]
        public string Status { get; set; }

        [JsonPropertyName("type")]
        public string Type { get; set; }

        [JsonPropertyName("price")]
        public float Price { get; set; }

        [JsonPropertyName("stop_price")]
        public float StopPrice { get; set; }

        [JsonPropertyName("avg_fill_price")]
        public float AvgFillPrice { get; set; }

        [JsonPropertyName("executed_quantity")]
        public float ExecutedQuantity { get; set; }

        [JsonPropertyName("last_fill_quantity")]
        public float LastFillQuantity { get; set; }

        [JsonPropertyName("remaining_quantity")]
        public float RemainingQuantity { get; set; }

        [JsonPropertyName("transaction_date")]
        public DateTime TransactionDate { get; set; }

        [JsonPropertyName("create_date")]
        public DateTime CreateDate { get; set; }

        [JsonPropertyName("account")]
        public string Account { get; set; }

        [JsonPropertyName("tag")]
        public string Tag { get; set; }
        #endregion
    }
    #endregion
}
