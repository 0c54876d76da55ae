// The brokerage's order vocabulary that ElraZo.Trading.cs names (Constants, namespace ElraZo.Brokerage.Symbol): order classes,
// sides, types, durations, statuses and the history event type of a trade. Absent from the repository; the values
// are the brokerage REST API's documented request and reply values.
namespace ElraZo.Brokerage.Symbol
{
    internal static class Constants
    {
        public const string EquityClass = "equity";
        public const string OptionClass = "option";

        public const string Buy = "buy";
        public const string Sell = "sell";
        public const string SellShort = "sell_short";
        public const string BuyToCover = "buy_to_cover";
        public const string BuyToOpen = "buy_to_open";
        public const string BuyToClose = "buy_to_close";
        public const string SellToOpen = "sell_to_open";
        public const string SellToClose = "sell_to_close";

        public const string MarketType = "market";
        public const string LimitType = "limit";
        public const string StopType = "stop";
        public const string StopLimitType = "stop_limit";

        public const string Day = "day";
        public const string Gtc = "gtc";
        public const string PreOrPost = "pre";
        public const string Extended = "post";

        public const string PendingOrderStatus = "pending";
        public const string OpenOrderStatus = "open";
        public const string PartiallyFilledOrderStatus = "partially_filled";
        public const string FilledOrderStatus = "filled";
        public const string ExpiredOrderStatus = "expired";
        public const string CanceledOrderStatus = "canceled";
        public const string RejectedOrderStatus = "rejected";
        public const string ErrorOrderStatus = "error";

        /// <summary>The status of an accepted order request.</summary>
        public const string OrderStatusOk = "ok";

        /// <summary>The account history event type of a trade.</summary>
        public const string Trade = "trade";
    }
}
