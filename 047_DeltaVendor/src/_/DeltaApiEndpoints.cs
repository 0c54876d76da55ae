/*
 * Defines the relative REST paths and the request parameter names for the vendor API as
 * compile-time string constants, so every caller spells each path and key the same way. Each path
 * begins with a slash, and three paths are built from a shorter one so they stay in step with it.
 */
namespace 냶
{
    internal class DeltaApiEndpoints
    {
        internal const string Products = "/products";
        internal const string Assets = "/assets";
        internal const string Tickers = "/tickers";
        internal const string HistoryCandles = "/history/candles";
        internal const string Trades = "/trades";
        internal const string WalletBalances = "/wallet/balances";
        internal const string WalletTransactions = "/wallet/transactions";
        internal const string Profile = "/profile";
        internal const string Orders = "/orders";
        internal const string Positions = "/positions";
        /// <summary>
        /// Built by const concatenation, so it resolves at compile time to /positions/margined, and
        /// changing Positions also changes this path.
        /// </summary>
        internal const string PositionsMargined = DeltaApiEndpoints.Positions + "/margined";
        internal const string OrdersBracket = DeltaApiEndpoints.Orders + "/bracket";
        internal const string Fills = "/fills";
        /// <summary>
        /// Derived from Orders like OrdersBracket, so it resolves to /orders/history.
        /// </summary>
        internal const string OrdersHistory = DeltaApiEndpoints.Orders + "/history";

        internal const string Live = "/live";
    }

    /// <summary>
    /// Holds the lowercase, underscore-separated keys used in requests, plus three uppercase string
    /// values kept apart from the keys.
    /// </summary>
    internal class DeltaApiParameters
    {
        /// <summary>
        /// These three are values, not parameter names, which is why they sit outside the
        /// parameter-name region.
        /// </summary>
        internal const string Mark = "MARK";
        internal const string Funding = "FUNDING";
        internal const string OpenInterest = "OI";

        #region parameters name

        internal const string Resolution = "resolution";
        internal const string ContractTypes = "contract_types";

        internal const string Symbol = "symbol";
        internal const string Start = "start";
        internal const string End = "end";
        internal const string ProductId = "product_id";
        internal const string Id = "id";
        internal const string Side = "side";
        internal const string LimitPrice = "limit_price";
        internal const string OrderType = "order_type";
        internal const string StopPrice = "stop_price";
        internal const string Size = "size";
        internal const string TrailAmount = "trail_amount";
        internal const string PostOnly = "post_only";
        internal const string ReduceOnly = "reduce_only";
        internal const string CloseOnTrigger = "close_on_trigger";
        internal const string StopOrderType = "stop_order_type";
        internal const string TimeInForce = "time_in_force";
        internal const string ClientOrderId = "client_order_id";
        internal const string BracketTakeProfitPrice = "bracket_take_profit_price";
        internal const string BracketStopLossPrice = "bracket_stop_loss_price";
        internal const string StopLossOrder = "stop_loss_order";
        internal const string TakeProfitOrder = "take_profit_order";

        /// <summary>
        /// These are distinct from Start and End above, which send the shorter keys start and end,
        /// so the pair chosen has to match the request being built.
        /// </summary>
        internal const string StartTime = "start_time";
        internal const string EndTime = "end_time";
        internal const string ProductIds = "product_ids";
        internal const string After = "after";
        internal const string PageSize = "page_size";
        internal const string TransactionTypes = "transaction_types";
        internal const string AssetIds = "asset_ids";

        #endregion parameters name
    }
}
