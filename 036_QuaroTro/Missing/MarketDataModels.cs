// The part's absent market-data models (the market is the part's MarketInfo, joined in Trading.cs; the side is
// JsonConvertors.cs'), enums, handler delegates and converter, written from their callers in
// QuavaBexMarketDataVendor and the models of API/Models.
using System.Text.Json.Serialization;
using QuaroTro.API.Models;
using TradingPlatform.BusinessLayer;

namespace QuaroTro.API
{
    [JsonConverter(typeof(JsonStringEnumConverter))]
    internal enum QuavaBexProductType { Spot, Perpetual }

    /// <summary>A bar as the vendor reads it: the candle data of QuavaBexCandleData.</summary>
    internal class QuavaBexCandle : QuavaBexCandleData { }

    /// <summary>The market-info push: the ticker model's fields.</summary>
    internal class QuavaBexMarketInfo : QuavaBexTicker { }

    /// <summary>
    /// The kinds of a market's subscription that QuavaBexSymbolSubscription keeps; no line of the part names a member.
    /// </summary>
    internal enum QuavaBexSubscriptionType { }

    internal delegate void QuavaBexTradeHandler(QuavaBexMarket market, QuavaBexTrade trade);
    internal delegate void QuavaBexQuoteHandler(QuavaBexMarket market, QuavaBexQuote quote);
    internal delegate void QuavaBexOrderBookHandler(QuavaBexMarket market, QuavaBexOrderBook orderBook);
    internal delegate void QuavaBexMarketInfoHandler(QuavaBexMarket market, QuavaBexMarketInfo info, bool includePrices);
    internal delegate void QuavaBexMessageHandler(string message);

    internal static class QuavaBexConverter
    {
        internal static AggressorFlag ToAggressorFlag(QuavaBexSide side) => side == QuavaBexSide.Long ? AggressorFlag.Buy : AggressorFlag.Sell;

        /// <summary>The candle period as the request names it: the period's length in seconds.</summary>
        internal static string ToCandlePeriod(Period period) => ((long)period.Duration.TotalSeconds).ToString();

        internal static SymbolType ToSymbolType(QuavaBexProductType type) => type == QuavaBexProductType.Perpetual ? SymbolType.Swap : SymbolType.Crypto;

        internal static string GetDescription(QuavaBexMarket market) => $"{market.BaseCurrency}/{market.QuoteCurrency}";
    }
}
