// The base of the quote-driven symbol topics (absent), written from its callers (Bid/Ask/BidSize/AskSize).
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>A symbol value sent again on each new quote.</summary>
internal abstract class QuoteDataTopic : SymbolDataTopic<double>
{
    protected QuoteDataTopic(int topicId, Action<RtdMessageDataBase> messageSender, string symbolName, string connectionName)
        : base(topicId, messageSender, symbolName, connectionName)
    {
    }

    protected override void Subscribe()
    {
        this.symbol.NewQuote += this.OnNewQuote;
    }

    protected override void Unsubscribe()
    {
        this.symbol.NewQuote -= this.OnNewQuote;
    }

    private void OnNewQuote(Symbol sender, Quote quote)
    {
        this.SendUpdate();
    }
}
