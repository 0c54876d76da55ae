/*
 * Holds one order read from JSON, where each JSON key maps to a member through JsonPropertyName.
 * Numeric fields are nullable, so an absent or null value stays distinct from zero. Enumerated
 * values arrive as raw strings. DeltaOrderFieldParser turns them into enums each time the matching
 * computed property is read, so parsing happens on every access rather than once at load. The
 * bracket and trailing flags at the end are derived from those parsed values and the stored
 * amounts.
 */
using DeltaVendor.API.Models;
using System.Diagnostics.CodeAnalysis;
using System.Text.Json.Serialization;

namespace DeltaVendor
{
    internal class DeltaOrder
    {
        [JsonPropertyName("id")]
        public DeltaIdentifier Id { get; set; }

        [JsonPropertyName("product_symbol")] // BTCUSD
        public string ProductSymbol { get; set; }

        [JsonPropertyName("user_id")]
        public DeltaIdentifier UserId { get; set; }

        [JsonPropertyName("size")]
        public double? Size { get; set; }

        [JsonPropertyName("unfilled_size")]
        public double? UnfilledSize { get; set; }

        [JsonPropertyName("order_type")]
        public string OrderTypeText; // Type
        /// <summary>
        /// Recomputed on every read from OrderTypeText, so changing the text changes this value
        /// with no cached copy to reset.
        /// </summary>
        public DeltaOrderType OrderType => DeltaOrderFieldParser.ToOrderType(OrderTypeText);

        [JsonPropertyName("stop_order_type")]
        public string StopOrderTypeText;
        public DeltaStopOrderKind StopOrderType => DeltaOrderFieldParser.ToStopOrderKind(StopOrderTypeText);

        [JsonPropertyName("limit_price")]
        public double? LimitPrice { get; set; }

        [JsonPropertyName("stop_price")]
        public double? StopPrice { get; set; }

        [JsonPropertyName("commission")]
        public double? Commission { get; set; }

        [JsonPropertyName("paid_commission")]
        public double? PaidCommission { get; set; }

        [JsonPropertyName("close_on_trigger")]
        public bool CloseOnTrigger { get; set; }

        [JsonPropertyName("reduce_only")]
        public bool ReduceOnly { get; set; }

        [JsonPropertyName("bracket_order")]
        public bool IsBracketOrder { get; set; }

        [JsonPropertyName("bracket_stop_loss_price")]
        public double? BracketStopLossPrice { get; set; }

        [JsonPropertyName("bracket_take_profit_price")]
        public double? BracketTakeProfitPrice { get; set; }

        [JsonPropertyName("client_order_id")]
        public string ClientOrderId { get; set; }

        [JsonPropertyName("state")]
        public string StateText; // Order State
        public DeltaOrderState State => DeltaOrderFieldParser.ToOrderState(StateText);

        [JsonPropertyName("side")]
        public string SideText;
        public DeltaSide Side => DeltaOrderFieldParser.ToSide(SideText);

        [JsonPropertyName("product_id")]
        public DeltaIdentifier ProductId { get; set; }

        [JsonPropertyName("average_fill_price")]
        public double? AverageFillPrice { get; set; }

        [JsonPropertyName("trail_amount")]
        public double? TrailAmount { get; set; }

        [JsonPropertyName("time_in_force")]
        public string TimeInForceText;
        public DeltaTimeInForce TIF => DeltaOrderFieldParser.ToTimeInForce(TimeInForceText);

        /// <summary>
        /// Not nullable, so a missing created_at leaves the default DateTime value rather than
        /// null.
        /// </summary>
        [JsonPropertyName("created_at")]
        public DateTime CreateAt { get; set; }

        [JsonPropertyName("updated_at")]
        public DateTime UpdatedAt { get; set; }

        /// <summary>
        /// A stop-loss stop kind alone is not enough, because the bracket flag must also be set; a
        /// plain stop order with the same kind gives false here.
        /// </summary>
        public bool IsStopLoss => IsBracketOrder && StopOrderType == DeltaStopOrderKind.StopLoss;

        /// <summary>
        /// Same rule as IsStopLoss: the bracket flag and the take-profit kind must both hold.
        /// </summary>
        public bool IsTakeProfit => IsBracketOrder && StopOrderType == DeltaStopOrderKind.TakeProfit;

        /// <summary>
        /// Only a null amount means not trailing, so a trail amount of 0 still makes this true.
        /// </summary>
        public bool IsTrailing => TrailAmount is not null;
    }
}
