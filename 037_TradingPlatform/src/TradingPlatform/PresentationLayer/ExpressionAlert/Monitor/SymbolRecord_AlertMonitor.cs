/*
 * Monitor that turns one symbol's live data into a value of T. In Configure, each converter that
 * is set subscribes to its matching symbol event, and each handler passes the converted value to
 * UpdateValue. Dispose removes the same subscriptions. When only the day-bar converter is set, the
 * monitor also subscribes to a stream chosen by the symbol's HistoryType. That stream's handler
 * returns at once because its converter is null, so only day bars update the value.
 */
namespace TradingPlatform.PresentationLayer.ExpressionAlert.Monitor
{
    using BusinessLayer;
    internal class SymbolRecord_AlertMonitor<T> : SymbolRecordEntity_AlertMonitor<T> where T : IComparable
    {
        public Func<Quote, T> QuoteToValue { get; init; }
        public Func<Level2Quote, DOMQuote, T> Level2ToValue { get; init; }
        public Func<Last, T> LastToValue { get; init; }
        public Func<Mark, T> MarkToValue { get; init; }
        public Func<DayBar, T> DayBarToValue { get; init; }

        public SymbolRecord_AlertMonitor(Symbol entity) : base(entity)
        {
        }

        public override void Configure()
        {
            // The base call runs first because it re-resolves _symbol through the core, so the
            // events below attach to that instance. Whenever any converter is set, _symbol must be
            // non-null here.
            base.Configure();
            if (QuoteToValue != null)
                _symbol.NewQuote += SymbolOnNewQuote;
            if (Level2ToValue != null)
                _symbol.NewLevel2 += SymbolOnNewLevel2;
            if (LastToValue != null)
                _symbol.NewLast += SymbolOnNewLast;
            if (MarkToValue != null)
                _symbol.NewMark += SymbolOnNewMark;
            if (DayBarToValue != null)
            {
                _symbol.NewDayBar += SymbolOnNewDayBar;
                // With only the day-bar converter set, Last history subscribes to NewLast, Mark
                // history to NewMark, and any other type falls to NewQuote. For example,
                // HistoryType.Mark adds NewMark and returns before reaching the quote line.
                if (QuoteToValue == null && Level2ToValue == null && LastToValue == null && MarkToValue == null)
                {
                    switch (_symbol.HistoryType)
                    {
                        case HistoryType.Last:
                            _symbol.NewLast += SymbolOnNewLast;
                            return;
                        case HistoryType.Mark:
                            _symbol.NewMark += SymbolOnNewMark;
                            return;
                    }
                    _symbol.NewQuote += SymbolOnNewQuote;
                }
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            // Each unsubscribe mirrors a Configure condition. The converters are init-only, so
            // these checks give the same results as at Configure, and the fallback repeats the
            // HistoryType choice to detach that same event.
            if (QuoteToValue != null)
                _symbol.NewQuote -= SymbolOnNewQuote;
            if (Level2ToValue != null)
                _symbol.NewLevel2 -= SymbolOnNewLevel2;
            if (LastToValue != null)
                _symbol.NewLast -= SymbolOnNewLast;
            if (MarkToValue != null)
                _symbol.NewMark -= SymbolOnNewMark;
            if (DayBarToValue != null)
            {
                _symbol.NewDayBar -= SymbolOnNewDayBar;
                if (QuoteToValue == null && Level2ToValue == null && LastToValue == null && MarkToValue == null)
                {
                    switch (_symbol.HistoryType)
                    {
                        case HistoryType.Last:
                            _symbol.NewLast -= SymbolOnNewLast;
                            return;
                        case HistoryType.Mark:
                            _symbol.NewMark -= SymbolOnNewMark;
                            return;
                    }
                    _symbol.NewQuote -= SymbolOnNewQuote;
                }
            }
        }

        /// <summary>
        /// Each handler checks its converter again. A fallback subscription reaches a handler whose
        /// converter is null and returns without calling UpdateValue.
        /// </summary>
        private void SymbolOnNewQuote(Symbol symbol, Quote quote)
        {
            if (QuoteToValue == null)
                return;
            T value = QuoteToValue(quote);
            UpdateValue(value);
        }

        private void SymbolOnNewLevel2(Symbol symbol, Level2Quote level2, DOMQuote dom)
        {
            if (Level2ToValue == null)
                return;
            T value = Level2ToValue(level2, dom);
            UpdateValue(value);
        }

        private void SymbolOnNewLast(Symbol symbol, Last last)
        {
            if (LastToValue == null)
                return;
            T value = LastToValue(last);
            UpdateValue(value);
        }

        private void SymbolOnNewMark(Symbol symbol, Mark mark)
        {
            if (MarkToValue == null)
                return;
            T value = MarkToValue(mark);
            UpdateValue(value);
        }

        private void SymbolOnNewDayBar(Symbol symbol, DayBar dayBar)
        {
            if (DayBarToValue == null)
                return;
            T value = DayBarToValue(dayBar);
            UpdateValue(value);
        }
    }
}
