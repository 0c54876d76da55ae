/*
 * Read-only view over a streamer Quote message. It gives bid and ask price, size, condition and
 * exchange code, plus indicator and shares per size unit, each read from the wrapped quote on
 * access.
 */
using SelmeRen.Streamer.Message.Marketdata;

namespace SelmeRen.API.Models.MarketData
{
    public class SelmeRenQuote : SelmeRenMarketData
    {
        public long? Timestamp { get { return quote.Timestamp; } }
        public char? AskCondition { get { return quote.AskCondition; } }
        public string AskExcode { get { return quote.AskExcode; } }
        public double? AskPrice { get { return quote.AskPrice; } }
        public double? AskSize { get { return quote.AskSize; } }
        public char? BidCondition { get { return quote.BidCondition; } }
        public string BidExcode { get { return quote.BidExcode; } }
        public double? BidPrice { get { return quote.BidPrice; } }
        public double? BidSize { get { return quote.BidSize; } }
        public char? Indicator { get { return quote.Indicator; } }
        public int? SharesPerSizeUnit { get { return quote.SharesPerSizeUnit; } }

        private Quote quote { get; }

        /// <summary>
        /// Internal constructor; the same Quote also feeds the base class, so Symbol and LocateCode
        /// come from the same message as these fields.
        /// </summary>
        internal SelmeRenQuote(Quote quote) : base(quote)
        {
            this.quote = quote;
        }
    }
}
