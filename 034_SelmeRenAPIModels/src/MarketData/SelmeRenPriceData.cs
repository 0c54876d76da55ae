/*
 * Read-only view over a streamer PriceData message. The base class supplies Symbol and LocateCode
 * from the same message, and every other property reads the wrapped PriceData at call time, so
 * nothing is cached here.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData
{
    public class SelmeRenPriceData : SelmeRenMarketData
    {
        /// <summary>
        /// Kept alongside the base class's reference so the PriceData-specific fields can be
        /// reached without a cast.
        /// </summary>
        private PriceData priceData { get; }
        /// <summary>
        /// Timestamps are longs as sent by the message; SelmeRenTrade.Format reads its own timestamp
        /// as Unix milliseconds.
        /// </summary>
        public long? Timestamp { get { return priceData.Timestamp; } }
        public double? AccumulatedPrice { get { return priceData.AccumulatedPrice; } }
        public double? AccumulatedTradeValue { get { return priceData.AccumulatedTradeValue; } }
        public double? AccumulatedVolume { get { return priceData.AccumulatedVolume; } }
        public double? Change { get { return priceData.Change; } }
        public double? Close { get { return priceData.Close; } }
        public double? High { get { return priceData.High; } }
        public double? Last { get { return priceData.Last; } }
        public double? LastTradeSize { get { return priceData.LastTradeSize; } }
        public long? LastTradeTime { get { return priceData.LastTradeTime; } }
        public double? Low { get { return priceData.Low; } }
        public double? Open { get { return priceData.Open; } }
        /// <summary>
        /// Percentage changes are float? while the prices and volumes are double?, so mixing them
        /// in arithmetic promotes the result to double.
        /// </summary>
        public float? PercentageChange { get { return priceData.PercentageChange; } }
        public double? PreviousClose { get { return priceData.PreviousClose; } }
        public Tick? Tick { get { return priceData.Tick; } }
        public long? TradeCount { get { return priceData.TradeCount; } }
        public double? Twap { get { return priceData.Twap; } }
        public double? Vwap { get { return priceData.Vwap; } }
        public bool? IsAnnualHigh { get { return priceData.IsAnnualHigh; } }
        public bool? IsAnnualLow { get { return priceData.IsAnnualLow; } }

        /// <summary>
        /// Pre-market and post-market values are separate fields; the regular Last, Change and Open
        /// getters do not fall back to them when they are null.
        /// </summary>
        public long? PreMarketTradeTime { get { return priceData.PreMarketTradeTime; } }
        public double? PreMarketLast { get { return priceData.PreMarketLast; } }
        public double? PreMarketVolume { get { return priceData.PreMarketVolume; } }
        public double? PreMarketChange { get { return priceData.PreMarketChange; } }
        public float? PreMarketPercentChange { get { return priceData.PreMarketPercentChange; } }
        public long? PostMarketLastTradeTime { get { return priceData.PostMarketLastTradeTime; } }
        public double? PostMarketLast { get { return priceData.PostMarketLast; } }
        public double? PostMarketVolume { get { return priceData.PostMarketVolume; } }
        public double? PostMarketChange { get { return priceData.PostMarketChange; } }
        public float? PostMarketPercentChange { get { return priceData.PostMarketPercentChange; } }

        /// <summary>
        /// Public, unlike the internal constructors of SelmeRenQuote, SelmeRenTrade and
        /// SelmeRenGreeks, so code outside this assembly can wrap a PriceData directly; it still
        /// passes the message to the internal base constructor.
        /// </summary>
        public SelmeRenPriceData(PriceData priceData) : base(priceData)
        {
            this.priceData = priceData;
        }
    }
}
