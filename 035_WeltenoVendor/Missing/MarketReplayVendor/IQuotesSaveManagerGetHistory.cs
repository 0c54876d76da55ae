using TradingPlatform.BusinessLayer.History.Storage;

namespace MarketReplayVendor.QuotesSaveManager;

/// <summary>A quotes save manager's quotes that are queued and not yet written to the history storage.</summary>
internal interface IQuotesSaveManagerGetHistory
{
    HistoryInterval GetNotSavedQuotesAsHistory(DateTime from, DateTime to);
}
