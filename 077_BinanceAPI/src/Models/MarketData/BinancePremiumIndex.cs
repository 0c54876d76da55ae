/*
 * Plain model of mark price and funding data for a symbol, with no data-contract attributes;
 * ToString shows only symbol and mark price.
 */
namespace BinanceAPI.Models.MarketData
{
    public class BinancePremiumIndex
    {
        public long Time { get; set; }

        public string Symbol { get; set; }

        public decimal MarkPrice { get; set; }

        public decimal EstimatedSettlePrice { get; set; }

        public decimal FundingRate { get; set; }

        public long NextFundingTime { get; set; }

        public override string ToString()
        {
            return $"{Symbol} | {MarkPrice}";
        }
    }
}
