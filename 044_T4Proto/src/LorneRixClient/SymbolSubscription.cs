/*
 * Tracks the subscription state for one market definition: the requested quote types, a
 * subscription ID, level-2 support and the latest merged quote. TryUpdateQuote folds partial quote
 * updates into a single Quote instance, which it both keeps and returns.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using LorneRix.API.REST.Contracts;

namespace LorneRixClient;

internal class SymbolSubscription
{
    public readonly MarketDefinition Symbol;

    private Quote quoteItem;

    private bool isLevel2Supported;

    public readonly List<SubscribeQuoteType> SubscribedQuoteTypes;

    public long SubscriptionId;

    public Quote QuoteItem
    {
        get
        {
            return quoteItem;
        }
        set
        {
            quoteItem = value;
        }
    }

    public bool IsLevel2Supported
    {
        get
        {
            return isLevel2Supported;
        }
        set
        {
            isLevel2Supported = value;
        }
    }

    public SymbolSubscription(MarketDefinition symbol)
    {
        Symbol = symbol;
        SubscribedQuoteTypes = new List<SubscribeQuoteType>();
    }

    /// <summary>
    /// The first call creates the quote with each missing value set to 0 and stores time; later
    /// calls overwrite only the values supplied and leave Time as first set. Example: (ask 10, bid
    /// null) gives Ask 10 and Bid 0, then (ask null, bid 9.5) gives Ask 10 and Bid 9.5. Both
    /// branches assign quote, so the method returns true.
    /// </summary>
    public bool TryUpdateQuote(double? ask, double? askSize, double? bid, double? bidSize, System.DateTime time, out Quote quote)
    {
        quote = null;
        if (QuoteItem == null)
        {
            Quote newQuote = new Quote
            {
                Ask = ask.GetValueOrDefault(),
                AskSize = askSize.GetValueOrDefault(),
                Bid = bid.GetValueOrDefault(),
                BidSize = bidSize.GetValueOrDefault(),
                Time = time
            };
            quote = newQuote;
            QuoteItem = newQuote;
        }
        else
        {
            if (ask.HasValue)
            {
                QuoteItem.Ask = ask.Value;
            }
            if (askSize.HasValue)
            {
                QuoteItem.AskSize = askSize.Value;
            }
            if (bid.HasValue)
            {
                QuoteItem.Bid = bid.Value;
            }
            if (bidSize.HasValue)
            {
                QuoteItem.BidSize = bidSize.Value;
            }
            quote = QuoteItem;
        }
        return quote != null;
    }
}
