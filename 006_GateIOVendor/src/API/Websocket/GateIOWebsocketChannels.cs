/*
 * Gate.io websocket channel names, kept as string constants grouped by market. Spot channels cover
 * public market data (tickers, trades, candlesticks, book ticker, order book) and private account
 * streams (orders, user trades, balances, price orders). Futures channels cover the same kinds of
 * public and private feeds.
 */
namespace GateIOVendor.API.Websocket
{
    /// <summary>
    /// Holds only const members, so each value is fixed at compile time and copied into any code
    /// that reads it.
    /// </summary>
    internal class GateIOWebsocketChannels
    {
        public const string SpotTickers = "spot.tickers";
        public const string SpotTrades = "spot.trades";
        public const string SpotCandlesticks = "spot.candlesticks";
        public const string SpotBookTicker = "spot.book_ticker";
        public const string SpotOrderBook = "spot.order_book";
        public const string SpotOrders = "spot.orders";
        public const string SpotUserTrades = "spot.usertrades";
        public const string SpotBalances = "spot.balances";
        public const string SpotMarginBalances = "spot.margin_balances";
        public const string SpotFundingBalances = "spot.funding_balances";
        public const string SpotCrossBalances = "spot.cross_balances";
        public const string SpotPriceOrders = "spot.priceorders";
        public const string FuturesTickers = "futures.tickers";
        public const string FuturesTrades = "futures.trades";
        public const string FuturesOrderBook = "futures.order_book";
        public const string FuturesBookTicker = "futures.book_ticker";
        public const string FuturesOrders = "futures.orders";
        public const string FuturesBalances = "futures.balances";
        public const string FuturesUserTrades = "futures.usertrades";
        public const string FuturesPositionCloses = "futures.position_closes";
        public const string FuturesPositions = "futures.positions";
    }
}
