using System.Threading;
using WooXVendor.Models;

namespace WooXVendor
{
    internal delegate void TradeHandler(WooXSymbol symbol, WooXTradeUpdate trade);

    internal delegate void QuoteHandler(WooXSymbol symbol, WooXQuote quote);

    internal delegate void MarkPriceHandler(WooXSymbol symbol, WooXPriceUpdate markPrice);

    internal delegate void TickerHandler(WooXSymbol symbol, WooXTicker ticker, WooXOpenInterest openInterest, WooXFundingRate fundingRate, bool isFirstTicker);

    /// <summary>Maps a stream name to its topic type (the market connector answers for the streams it subscribed).</summary>
    public interface IWooXMarketTopicTypeParser
    {
        bool TryParse(string topic, out string topicType);
    }

    /// <summary>What a symbol's subscription and order book need of their owner: the book requested over the stream.</summary>
    internal interface ISymbolSubscriptionOwner
    {
        WooXOrderBook RequestOrderBook(WooXSymbol symbol, CancellationToken cancellationToken, out string error);
    }

    /// <summary>A futures instrument's state (WooXConnector.GetFuturesInfo).</summary>
    internal class WooXFuturesInfo
    {
        [Newtonsoft.Json.JsonProperty("symbol")]
        public string Symbol { get; set; }

        [Newtonsoft.Json.JsonProperty("mark_price")]
        public double? MarkPrice { get; set; }

        [Newtonsoft.Json.JsonProperty("est_funding_rate")]
        public double? EstFundingRate { get; set; }

        [Newtonsoft.Json.JsonProperty("open_interest")]
        public double? OpenInterest { get; set; }
    }
}
