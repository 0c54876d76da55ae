/*
 * Relays a source Symbol's market data into the emulator under the emulator's own symbol id.
 * InitializeStartValues first pushes a day bar built from the source's current fields and, when
 * the book is not empty, a depth-of-market snapshot. It then subscribes five handlers to the
 * source's events. Each handler rebuilds the incoming item with MessageSymbol.Id and forwards it
 * through pushNewMessageQuote. Dispose removes the same five handlers before base disposal, so
 * InitializeStartValues should run once per instance, because a second call would subscribe every
 * handler again.
 */
using EmulatorBasedHelper;
using TradingEmulator.TradingSimulationWithExternalSorce;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingSimulatorVendor
{
    internal class QuoteGeneratorFromSymbol : QuoteGeneratorFromExternalSource
    {
        /// <summary>
        /// Platform symbol whose fields and events feed this generator; set once in the
        /// constructor.
        /// </summary>
        private readonly Symbol sourceSymbol;

        public QuoteGeneratorFromSymbol(MessageSymbol messageSymbol, Symbol symbol,
            Action<MessageQuote> pushNewMessageQuote, Action<DomWrapper> pushDom) : base(messageSymbol,
            pushNewMessageQuote, pushDom) => sourceSymbol = symbol;

        /// <summary>
        /// The snapshot pushes come before the event subscriptions, so the initial day bar and book
        /// reach the consumer ahead of any event forwarded by this generator. Events the source
        /// raises before the subscriptions are not forwarded.
        /// </summary>
        public override void InitializeStartValues()
        {
            //push common history quote
            var dayBar = new DayBar(MessageSymbol.Id, sourceSymbol.QuoteDateTime)
            {
                Open = sourceSymbol.Open,
                High = sourceSymbol.High,
                Low = sourceSymbol.Low,
                PreviousClose = sourceSymbol.PrevClose,
                Last = sourceSymbol.Last,
                LastSize = sourceSymbol.LastSize,
                Bid = sourceSymbol.Bid,
                Ask = sourceSymbol.Ask,
                BidSize = sourceSymbol.BidSize,
                AskSize = sourceSymbol.AskSize,
                Change = sourceSymbol.Change,
                ChangePercentage = sourceSymbol.ChangePercentage,
                Ticks = sourceSymbol.Ticks,
                Trades = sourceSymbol.Trades,
                Volume = sourceSymbol.Volume,
                QuoteAssetVolume = sourceSymbol.QuoteAssetVolume,
                PrevSettlementPrice = sourceSymbol.PrevSettlement
            };

            // With no callback supplied, the null-conditional call sends nothing and raises no
            // error.
            pushNewMessageQuote?.Invoke(dayBar);

            //push dom
            var dom = sourceSymbol.DepthOfMarket.BuildMessage();

            // One non-empty side is enough: 3 asks and 0 bids still sends a DOMQuote, while an
            // empty book on both sides sends none.
            if (dom.Asks.Any() || dom.Bids.Any())
            {
                pushNewMessageQuote?.Invoke(new DOMQuote(MessageSymbol.Id, dom.Time)
                {
                    Asks = dom.Asks,
                    Bids = dom.Bids
                });
            }

            // Every subscription here has a matching removal in Dispose; add or remove handlers in
            // both places together.
            sourceSymbol.NewLevel2 += Symbol_NewLevel2;
            sourceSymbol.NewQuote += Symbol_NewQuote;
            sourceSymbol.NewLast += Symbol_NewLast;
            sourceSymbol.NewDayBar += Symbol_NewDayBar;
            sourceSymbol.NewMark += SourceSymbol_NewMark;
        }

        /// <summary>
        /// Detaching first means the source symbol stops calling into this generator and no longer
        /// holds it through its event lists once base disposal has run.
        /// </summary>
        public override void Dispose()
        {
            sourceSymbol.NewDayBar -= Symbol_NewDayBar;
            sourceSymbol.NewLevel2 -= Symbol_NewLevel2;
            sourceSymbol.NewQuote -= Symbol_NewQuote;
            sourceSymbol.NewLast -= Symbol_NewLast;
            sourceSymbol.NewMark -= SourceSymbol_NewMark;

            base.Dispose();
        }

        /// <summary>
        /// Copies time, price and size unchanged and swaps in the emulator's symbol id.
        /// </summary>
        private void SourceSymbol_NewMark(Symbol symbol, Mark mark) =>
            pushNewMessageQuote?.Invoke(new Mark(MessageSymbol.Id, mark.Time, mark.Price, mark.Size));

        /// <summary>
        /// Same field-by-field copy as the start-up day bar, but taken from the event's bar and
        /// keyed by MessageSymbol.Id.
        /// </summary>
        private void Symbol_NewDayBar(Symbol symbol, DayBar dayBar)
        {
            pushNewMessageQuote?.Invoke(new DayBar(MessageSymbol.Id, dayBar.Time)
            {
                Open = dayBar.Open,
                High = dayBar.High,
                Low = dayBar.Low,
                PreviousClose = dayBar.PreviousClose,
                Last = dayBar.Last,
                LastSize = dayBar.LastSize,
                Bid = dayBar.Bid,
                Ask = dayBar.Ask,
                BidSize = dayBar.BidSize,
                AskSize = dayBar.AskSize,
                Change = dayBar.Change,
                ChangePercentage = dayBar.ChangePercentage,
                Ticks = dayBar.Ticks,
                Trades = dayBar.Trades,
                Volume = dayBar.Volume,
                PrevSettlementPrice = dayBar.PrevSettlementPrice
            });
        }

        private void Symbol_NewLast(Symbol symbol, Last last)
        {
            // AggressorFlag and TickDirection are not constructor arguments, so they are copied
            // separately; otherwise forwarded trades would carry default values.
            pushNewMessageQuote?.Invoke(new Last(MessageSymbol.Id, last.Price, last.Size, last.Time)
            {
                AggressorFlag = last.AggressorFlag,
                TickDirection = last.TickDirection
            });
        }

        private void Symbol_NewQuote(Symbol symbol, Quote quote)
        {
            pushNewMessageQuote?.Invoke(new Quote(MessageSymbol.Id, quote.Bid, quote.BidSize, quote.Ask, quote.AskSize,
                quote.Time));
        }

        /// <summary>
        /// The event carries either a full book or a single level. A non-null dom wins and returns
        /// early, so level2 is ignored when both are set. When both are null, nothing is pushed.
        /// </summary>
        private void Symbol_NewLevel2(Symbol symbol, Level2Quote level2, DOMQuote dom)
        {
            if (dom != null)
            {
                pushNewMessageQuote?.Invoke(new DOMQuote(MessageSymbol.Id, dom.Time)
                {
                    Asks = dom.Asks,
                    Bids = dom.Bids
                });

                return;
            }

            if (level2 != null)
            {
                // The level keeps its price type, level id and Closed flag; only the symbol id is
                // replaced.
                pushNewMessageQuote?.Invoke(new Level2Quote(level2.PriceType, MessageSymbol.Id, level2.Id, level2.Price,
                    level2.Size, level2.Time)
                {
                    Closed = level2.Closed
                });
            }
        }
    }
}
