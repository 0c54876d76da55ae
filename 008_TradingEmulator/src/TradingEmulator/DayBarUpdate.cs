/*
 * Declares contracts for building a day bar from either a quote message or a history holder, and
 * for processing incoming quotes with no return value.
 */
using TradingPlatform.BusinessLayer;
namespace TradingEmulator
{
    public interface IDayBarUpdate
    {
        DayBar UpdateByQuote(MessageQuote quoteMsg);

        DayBar UpdateByHistory(HistoryHolder holder);
    }
}
namespace TradingEmulator.TradingSimulationWithExternalSorce
{
    interface IQuoteProcessor
    {
        void Process(MessageQuote quote);
    }
}
