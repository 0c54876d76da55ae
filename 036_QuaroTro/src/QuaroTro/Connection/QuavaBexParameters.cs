namespace QuaroTro.Connection { internal class QuavaBexParameters {
        /// <summary>
        /// Query and body parameter names as the exchange API expects them.
        /// </summary>
        internal const string MarketId = "market_id", OrderId = "order_id", Price = "price", TriggerPrice = "trigger_price", Size = "size", SizePercent = "size_percent", Side = "side", TimeInForce = "time_in_force", Type = "type", ClientOrderId = "client_order_id", Leverage = "leverage", Period = "period", TimestampFrom = "timestamp_from", StartTime = "start_time", TimestampTo = "timestamp_to", EndTime = "end_time", Page = "p_page", Limit = "p_limit", OperationsType = "ops_type";
    } }
