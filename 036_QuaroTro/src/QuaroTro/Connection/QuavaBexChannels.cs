/*
 * Names the four stream channels: trade, order book, market and account.
 */
namespace QuaroTro.Connection { internal class QuavaBexChannels {
        internal const string Trade = "trade", OrderBook = "orderbook", Market = "market", Account = "account";
    } }
