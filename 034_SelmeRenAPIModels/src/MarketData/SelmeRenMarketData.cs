/*
 * Base for the market data views: it holds the streamer message and exposes the Symbol and
 * LocateCode that every derived view shares.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData
{
    public class SelmeRenMarketData
    {
        private MarketdataMessage message;

        public string Symbol { get { return message.Symbol; } }
        public int? LocateCode{ get { return message.LocateCode; } }

        internal SelmeRenMarketData(MarketdataMessage message)
        {
            this.message = message;
        }
    }
}
