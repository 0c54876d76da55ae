/*
 * Plain ticker model without data-contract attributes. Price and volume fields are nullable
 * decimals, so a field a source doesn't fill stays null rather than 0, while times, trade ids and
 * the trade count are non-null longs that default to 0.
 */
namespace BinanceAPI.Models.MarketData
{
    public class BinanceTicker
    {
        public string Symbol { get; set; }

        public decimal? PriceChange { get; set; }

        public decimal? PriceChangePercent { get; set; }

        public decimal? WeightedAveragePrice { get; set; }

        public decimal? PreviousClosePrice { get; set; }

        public decimal? LastPrice { get; set; }

        public decimal? LastQuantity { get; set; }

        public decimal? BidPrice { get; set; }

        public decimal? BidQuantity { get; set; }

        public decimal? AskPrice { get; set; }

        public decimal? AskQuantity { get; set; }

        public decimal? OpenPrice { get; set; }

        public decimal? HighPrice { get; set; }

        public decimal? LowPrice { get; set; }

        public decimal? BaseAssetVolume { get; set; }

        public decimal? QuoteAssetVolume { get; set; }

        public long OpenTime { get; set; }

        public long CloseTime { get; set; }

        public long FirstTradeId { get; set; }

        public long LastTradeId { get; set; }

        public long TotalTradesCount { get; set; }

        public override string ToString()
        {
            // A null Symbol prints as empty.
            return Symbol ?? "";
        }
    }
}
