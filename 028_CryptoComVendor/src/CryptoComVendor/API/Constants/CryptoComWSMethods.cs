/*
 * Collects the request method names sent to the exchange as string constants. The groups cover
 * subscription control, authentication, heartbeat handling, spot order and account calls, their
 * margin counterparts, and balance and position calls.
 */
namespace CryptoComVendor.Api.Constants
{
    class CryptoComWSMethods
    {
        internal const string WsSubscribeMethodName = "subscribe";
        internal const string WsUnsubscribeMethodName = "unsubscribe";
        internal const string AuthMethodName = "public/auth";
        /// <summary>
        /// These two pair up: the first is the method seen on an incoming heartbeat, the second the
        /// method used for the reply.
        /// </summary>
        internal const string HeartbeatMethodKey = "public/heartbeat";
        internal const string HeartbeatResponseMethodKey = "public/respond-heartbeat";
        internal const string OpenOrdersRequestMethod = "private/get-open-orders";
        internal const string Order_CreateMethodName = "private/create-order";
        internal const string Order_CancelMethodName = "private/cancel-order";
        internal const string Trades_GetMethodName = "private/get-trades";
        internal const string OrderHistoryRequestMethod = "private/get-order-history";
        internal const string AccountRequestMethod = "private/get-account-summary";

        /// <summary>
        /// Margin variants repeat the spot names above with a "margin/" segment inserted after
        /// "private/".
        /// </summary>
        internal const string AccountMarginRequestMethod = "private/margin/get-account-summary";
        internal const string MarginOpenOrdersRequestMethod = "private/margin/get-open-orders";
        internal const string MarginOrder_CreateMethodName = "private/margin/create-order";
        internal const string MarginOrder_CancelMethodName = "private/margin/cancel-order";
        internal const string MarginTrades_GetMethodName = "private/margin/get-trades";
        internal const string MarginOrderHistoryRequestMethod = "private/margin/get-order-history";

        /// <summary>
        /// These balance and position calls have no margin variant in this list.
        /// </summary>
        internal const string UserBalanceRequestMethod = "private/user-balance";
        internal const string GetPositionsRequestMethod = "private/get-positions";
        internal const string ClosePositionMethod = "private/close-position";
    }
}
