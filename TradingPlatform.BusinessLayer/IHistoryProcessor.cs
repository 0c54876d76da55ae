namespace TradingPlatform.BusinessLayer;

/// <summary>A history processor as its users see it: history in, items out; live quotes in, item events out.</summary>
public interface IHistoryProcessor : IDisposable
{
    event HistoryEventHandler NewHistoryItem;
    event HistoryEventHandler HistoryItemUpdated;
    SubscribeQuoteType? GetSubscribeQuoteType { get; }
    void Initialize(HistoryRequestParameters historyRequestParameters);
    IList<IHistoryItem> AggregateHistory(HistoryHolder historyHolder);
    void ProcessQuote(MessageQuote messageQuote);
    string GetTimeToNextBar();
    void CorrectHistoryRequestBorders(HistoryRequestParameters historyRequestParameters);
}
