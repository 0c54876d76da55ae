/*
 * Holds one time-and-sales row, built from one of four sources: a live quote, a live trade, a
 * historical trade item or a historical bid/ask tick. Each constructor copies only the fields its
 * source carries and leaves every other property null. The table item later shows those null
 * properties as empty cells, so quote rows and trade rows fill different columns of the same
 * table. The symbol is passed in separately and stored in every case.
 */
#nullable enable
using TradingPlatform.BusinessLayer;

namespace TimeAndSalesPanel
{
    public class TimeAndSalesBusinessObject
    {
        #region Properties

        public Symbol Symbol { get; }
        public DateTime? Time { get; }
        public double? Last { get; }
        /// <summary>
        /// Size is the only property with a public setter, so it can be changed after construction;
        /// all other properties are fixed by the constructor.
        /// </summary>
        public double? Size { get; set; }
        public AggressorFlag? AggressorFlag { get; }
        public double? Bid { get; }
        public double? BidSize { get; }
        public double? Ask { get; }
        public double? AskSize { get; }
        public double? OpenInterest { get; }
        public TickDirection? TickDirection { get; }
        public TickDirection? BidTickDirection { get; }
        public TickDirection? AskTickDirection { get; }

        public string? Seller { get; }
        public string? Buyer { get; }
        public string? TradeID { get; }
        #endregion Properties

        /// <summary>
        /// Fills only the bid/ask side and the time; Last, Size, AggressorFlag, OpenInterest and
        /// the trade fields stay null.
        /// </summary>
        public TimeAndSalesBusinessObject(Quote quote, Symbol symbol)
        {
            Ask = quote.Ask;
            AskSize = quote.AskSize;
            AskTickDirection = quote.AskTickDirection;
            Bid = quote.Bid;
            BidSize = quote.BidSize;
            BidTickDirection = quote.BidTickDirection;
            Time = quote.Time;
            Symbol = symbol;
        }

        /// <summary>
        /// This is the only constructor that sets TradeID; rows built from history items never
        /// carry one.
        /// </summary>
        public TimeAndSalesBusinessObject(Last last, Symbol symbol)
        {
            Last = last.Price;
            Size = last.Size;
            Time = last.Time;
            AggressorFlag = last.AggressorFlag;
            Symbol = symbol;
            TickDirection = last.TickDirection;
            OpenInterest = last.OpenInterest;
            Buyer = last.Buyer;
            Seller = last.Seller;
            TradeID = last.TradeId;
        }

        /// <summary>
        /// The item's Volume becomes Size and its TimeLeft becomes Time; TradeID stays null.
        /// </summary>
        public TimeAndSalesBusinessObject(HistoryItemLast lastTick, Symbol symbol)
        {
            Last = lastTick.Price;
            Size = lastTick.Volume;
            Time = lastTick.TimeLeft;
            AggressorFlag = lastTick.AggressorFlag;
            TickDirection = lastTick.TickDirection;
            OpenInterest = lastTick.OpenInterest;
            Symbol = symbol;
            Buyer = lastTick.Buyer;
            Seller = lastTick.Seller;
        }

        /// <summary>
        /// Fills the same fields as the quote constructor, but takes the timestamp from TimeLeft.
        /// </summary>
        public TimeAndSalesBusinessObject(HistoryItemTick tick, Symbol symbol)
        {
            Ask = tick.Ask;
            AskSize = tick.AskSize;
            AskTickDirection = tick.AskTickDirection;
            Bid = tick.Bid;
            BidSize = tick.BidSize;
            BidTickDirection = tick.BidTickDirection;
            Time = tick.TimeLeft;
            Symbol = symbol;
        }
    }
}
