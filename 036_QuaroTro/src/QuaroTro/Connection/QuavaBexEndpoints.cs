/*
 * Holds the REST paths for orders, cancel-all, leverage, account, candles, markets, market trades,
 * fills and balance operations.
 */
namespace QuaroTro.Connection { internal class QuavaBexEndpoints {
        internal const string Orders = "/orders", CancelAllOrders = "/orders/cancel_all", AccountLeverage = "/account/leverage", Account = "/account", Candles = "/candles", Markets = "/markets", MarketTrades = "/markets/trades", Fills = "/fills", BalanceOperations = "/balanceops";
    } }
