using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading;
using PoloniexVendor.PoloniexAPI;
using PoloniexVendor.PoloniexAPI.Models;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace PoloniexVendor
{
    /// <summary>
    /// The vendor's conversions, called as extensions. The bodies are PoloniexConstants' helpers.
    /// </summary>
    internal static class PoloniexExtensions
    {
        public static CancellationToken ConnectionCancellationToken
        {
            get => PoloniexConstants.ConnectionCancellationToken;
            set => PoloniexConstants.ConnectionCancellationToken = value;
        }

        /// <summary>The order types PlaceOrder handles (market, sent as an aggressive limit, and limit) with the durations it maps (IOC and FOK on the exchange account only).</summary>
        public static IList<OrderType> AllowedOrderTypes()
        {
            var tifs = new[] { TimeInForce.GTC, TimeInForce.IOC, TimeInForce.FOK };
            return new List<OrderType> { new MarketOrderType(tifs), new LimitOrderType(tifs) };
        }

        public static MessageSymbol ToMessageSymbol(this PoloniexTicker ticker) => PoloniexConstants.GetSymbol(ticker);

        public static MessageAsset ToMessageAsset(this PoloniexCurrency currency) => PoloniexConstants.GetAsset(currency);

        public static MessageAccount ToMessageAccount(this PoloniexAccount account) => PoloniexConstants.GetAccount(account);

        public static DayBar ToDayBarMessage(this PoloniexTicker ticker) => PoloniexConstants.GetBar(ticker);

        public static HistoryItemBar ToHistoryItemBar(this PoloniexCandle candle) => PoloniexConstants.GetBar(candle);

        public static HistoryItemLast ToHistoryItemLast(this PoloniexTick tick, IHistoryItem lastSendItem) => PoloniexConstants.GetLast(tick, lastSendItem);

        public static List<HistoryItemBar> ToHistoryItemBars(this List<PoloniexTick> ticks) => PoloniexConstants.GetBarsFromTrades(ticks);

        public static MessageTrade ToMessageTrade(this PoloniexTick tick) => PoloniexConstants.GetTrade(tick);

        public static MessageOpenOrder ToMessageOpenOrder(this PoloniexOrder order) => PoloniexConstants.GetOpenOrder(order);

        public static MessageCloseOrder ToMessageClosedOrder(this PoloniexOrder order) => PoloniexConstants.GetCloseOrder(order);

        public static MessageOrderHistory ToMessageOrderHistory(this PoloniexOrder order) => PoloniexConstants.GetOrderHistory(order);

        public static MessageOpenPosition ToMessageOpenPosition(this PoloniexPosition position) => PoloniexConstants.GetOpenPosition(position);

        public static MessageClosePosition ToMessageClosePosition(this PoloniexPosition position) => PoloniexConstants.GetClosePosition(position);

        /// <summary>
        /// Candle period in seconds.
        /// </summary>
        public static int ToPoloniexPeriod(this Period period) => PoloniexConstants.GetHistoryBarInterval(period);

        public static PoloniexAccountType ToPoloniexAccountType(this string accountId) => PoloniexConstants.GetAccountType(accountId);

        /// <summary>
        /// Name of the private API's time-in-force flag; empty for good-till-cancel.
        /// </summary>
        public static string ToPoloniexTimeInForceType(this TimeInForce timeInForce) => PoloniexConstants.GetStatusString(timeInForce);

        /// <summary>
        /// "BTC_ETH" becomes "ETH/BTC".
        /// </summary>
        public static string ToSymbolName(this string poloniexSymbol) => PoloniexConstants.GetDescription(poloniexSymbol);

        /// <summary>
        /// A platform quote subscription is a ticker subscription (day bar and best bid/ask), level2
        /// the book and last the trades.
        /// </summary>
        public static PoloniexSubscribeType ToPoloniexSubscribeType(this SubscribeQuoteType type) => type switch
        {
            SubscribeQuoteType.Level2 => PoloniexSubscribeType.Level2,
            SubscribeQuoteType.Last => PoloniexSubscribeType.Trades,
            _ => PoloniexSubscribeType.Ticker,
        };

        public static string GetDescription(this Enum value)
        {
            var field = value.GetType().GetField(value.ToString());
            var attribute = field == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));
            return attribute?.Description ?? value.ToString();
        }

        public static IEnumerable<Level2Quote> ToQuoteLevel2Collection(string symbol, DateTime time, IDictionary<double, double> levels, PoloniexOrderSide side) =>
            PoloniexConstants.GetQuotes(symbol, time, levels, side);
    }
}
