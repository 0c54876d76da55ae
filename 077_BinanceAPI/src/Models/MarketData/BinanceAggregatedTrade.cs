/*
 * Adds first and last trade ids to the inherited trade fields.
 */
namespace BinanceAPI.Models.MarketData
{
    public class BinanceAggregatedTrade : BinanceTrade
    {
        public long FirstTradeId { get; set; }

        public long LastTradeId { get; set; }
    }
}
