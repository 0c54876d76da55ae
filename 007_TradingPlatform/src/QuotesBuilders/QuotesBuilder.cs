/*
 * Base for the quote builders: it holds the symbol that quotes are stamped with and declares
 * Build, which turns a stack of history items into quote holders.
 */
namespace QuotesBuilders
{
    internal abstract class QuotesBuilder
    {
        protected readonly TradingPlatform.BusinessLayer.Integration.MessageSymbol Symbol;

        public abstract IEnumerable<EmulatorBasedHelper.QuotesHolder> Build(TradingPlatform.BusinessLayer.IHistoryItem[] stack);

        protected QuotesBuilder(TradingPlatform.BusinessLayer.Integration.MessageSymbol symbol)
        {
            Symbol = symbol;
        }
    }
}
