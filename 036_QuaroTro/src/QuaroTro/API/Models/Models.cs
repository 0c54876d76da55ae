/*
 * Holds the JSON shapes of exchange ticker, trade and order messages, mapped from snake_case keys
 * by JsonPropertyName attributes. Most numeric fields are nullable, so a missing key stays null
 * instead of reading as zero. Each type turns its raw integer time into a UTC DateTime by dividing
 * it by 1000 and reading the result as Unix milliseconds, so the raw values are taken as
 * microseconds. Order types also expose boolean shortcuts derived from their nullable enum fields.
 */
using System;
using System.Text.Json.Serialization;
using QuaroTro.API;

namespace QuaroTro.API.Models // market data models
{
    internal class QuavaBexTicker
    {
        [JsonPropertyName("best_bid")] public double? BestBid { get; set; }
        [JsonPropertyName("best_ask")] public double? BestAsk { get; set; }
        [JsonPropertyName("market_price")] public double? MarketPrice { get; set; }
        [JsonPropertyName("index_price")] public double? IndexPrice { get; set; }
        [JsonPropertyName("last_trade_price")] public double? LastTradePrice { get; set; }
        [JsonPropertyName("open_interest")] public double? OpenInterest { get; set; }
        [JsonPropertyName("last_trade_price_24high")] public double? High24 { get; set; }
        [JsonPropertyName("last_trade_price_24low")] public double? Low24 { get; set; }
        [JsonPropertyName("last_trade_price_24h_change_premium")] public double? Change24Premium { get; set; }
        [JsonPropertyName("last_trade_price_24h_change_basis")] public double? Change24Basis { get; set; }
        [JsonPropertyName("average_daily_volume")] public double? AverageDailyVolume { get; set; }
        [JsonPropertyName("last_funding_rate_basis")] public double? FundingRateBasis { get; set; }
        [JsonPropertyName("last_update_time")] public long? LastUpdateTime { get; set; }

        /// <summary>
        /// Null when no update time was sent; otherwise the microsecond value is cut to whole
        /// milliseconds, e.g. 1,234,567 becomes 1,234 ms, and returned as UTC.
        /// </summary>
        public DateTime? UpdateTime
        {
            get
            {
                if (LastUpdateTime is null) return null;
                return DateTimeOffset.FromUnixTimeMilliseconds(LastUpdateTime.Value / 1000).UtcDateTime;
            }
        }
    }
    
    
    internal class QuavaBexTrade
    {
        [JsonPropertyName("id")] public string TradeId { get; set; }

        [JsonPropertyName("price")] public double Price { get; set; }

        [JsonPropertyName("size")] public double Size { get; set; }

        /// <summary>
        /// Raw trade time in microseconds, since Time divides it by 1000 before the millisecond
        /// conversion.
        /// </summary>
        [JsonPropertyName("timestamp")] public long Timestamp;
        [JsonPropertyName("taker_side")] public QuavaBexSide Side { get; set; }


        /// <summary>
        /// Virtual so derived trade types can supply their own time; this version drops any
        /// sub-millisecond remainder through integer division.
        /// </summary>
        public virtual DateTime Time => DateTimeOffset.FromUnixTimeMilliseconds(Timestamp / 1000).UtcDateTime;
    }
}

namespace QuaroTro.API.Trading // order models
{
    internal class QuavaBexOrder : Models.QuavaBexObject, IRabbitTimeItem
    {
        [JsonPropertyName("id")] public string Id { get; set; }

        [JsonPropertyName("client_order_id")] public string ClientOrderId { get; set; }

        [JsonPropertyName("initial_size")] public double? InitSize { get; set; }

        [JsonPropertyName("market_id")] public string SymbolId { get; set; }

        [JsonPropertyName("profile_id")] public long AccountId { get; set; }

        [JsonPropertyName("order_type")] public QuavaBexOrderType? OrderType { get; set; }

        [JsonPropertyName("price")] public double? Price { get; set; }

        [JsonPropertyName("trigger_price")] public double? TriggerPrice { get; set; }

        [JsonPropertyName("size")] public double? Size { get; set; }

        [JsonPropertyName("total_filled_size")] public double? TotalFilledSize { get; set; }

        [JsonPropertyName("size_percent")] public double? SizePercent { get; set; }

        [JsonPropertyName("side")] public QuavaBexSide? Side { get; set; }

        [JsonPropertyName("status")] public QuavaBexOrderStatus? Status { get; set; }

        [JsonPropertyName("time_in_force")] public QuavaBexTimeInForce? TimeInForce { get; set; }

        [JsonPropertyName("reason")] public string Reason { get; set; }

        [JsonPropertyName("updated_at")] public long? UpdatedAt;
        [JsonPropertyName("timestamp")] public long? Timestamp;


        /// <summary>
        /// A null OrderType matches neither pattern, so an order of unknown type is neither
        /// take-profit nor stop-loss; plain and limit variants both count.
        /// </summary>
        public bool IsTakeProfit => OrderType is QuavaBexOrderType.TakeProfit or QuavaBexOrderType.TakeProfitLimit;

        public bool IsStopLoss => OrderType is QuavaBexOrderType.StopLoss or QuavaBexOrderType.StopLossLimit;

        /// <summary>
        /// False both when TimeInForce is null and when it holds any other value.
        /// </summary>
        public bool IsPostOnly => TimeInForce is QuavaBexTimeInForce.PostOnly;

        public DateTime Time
        {
            get
            {
                // Prefers the update time but treats zero like a missing value, so an order whose
                // UpdatedAt is 0 reports its Timestamp instead.
                var t = UpdatedAt is null or 0 ? Timestamp : UpdatedAt;
                // With neither time present the result is the default DateTime rather than null,
                // so callers must check for that value themselves.
                if (t == null) return default;

                return DateTimeOffset.FromUnixTimeMilliseconds(t.Value / 1000).UtcDateTime;
            }
        }
    }
}
