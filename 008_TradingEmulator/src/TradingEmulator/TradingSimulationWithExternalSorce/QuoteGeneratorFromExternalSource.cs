/*
 * Base for quote generators driven by an external feed, which turn incoming quotes into DomWrapper
 * books passed to the pushDom callback. Level 1 quotes each produce a one-level book until a full
 * DOM or an incremental level 2 quote arrives. After that GenerateLevel2FromLevel1 stays false and
 * level 1 quotes no longer produce books. Full DOM snapshots replace the held book, and level 2
 * updates insert, move, resize or remove single levels by id. Both keep asks ascending and bids
 * descending by price, and the same Level2Dom instance is changed and pushed each time.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.TradingSimulationWithExternalSorce;

public abstract class QuoteGeneratorFromExternalSource : QuoteGeneratorBase
{
    /// <summary>
    /// True from construction, and set false by either level 2 handler; no shown code sets it back
    /// to true.
    /// </summary>
    private bool _generateLevel2FromLevel1;

    public bool GenerateLevel2FromLevel1
    {
        get => _generateLevel2FromLevel1;
        private set => _generateLevel2FromLevel1 = value;
    }

    /// <summary>
    /// Book kept across calls; asks are held in ascending and bids in descending price order.
    /// </summary>
    private readonly DomWrapper Level2Dom;
    protected readonly Action<MessageQuote> pushNewMessageQuote;

    private readonly Action<DomWrapper> pushDom;

    protected QuoteGeneratorFromExternalSource(MessageSymbol messageSymbol, Action<MessageQuote> pushNewMessageQuote, Action<DomWrapper> pushDom) : base(messageSymbol)
    {
        this.pushNewMessageQuote = pushNewMessageQuote;

        this.pushDom = pushDom;

        Level2Dom = new DomWrapper
        {
            SymbolId = MessageSymbol.Id,
            QuoteTime = Core.Instance.TimeUtils.DateTimeUtcNow,
            Asks = new List<PriceLevelItem>(),
            Bids = new List<PriceLevelItem>()
        };

        GenerateLevel2FromLevel1 = true;
    }

    public virtual void InitializeStartValues()
    {
    }

    /// <summary>
    /// Builds the level 2 message from the book as it stands at the time of the call.
    /// </summary>
    internal Message GetWrappedDom()
    {
        return Level2Dom.GetGeneratedQuotesLevel2();
    }

    /// <summary>
    /// For example, bid 99.5 x 10 and ask 100 x 5 yield a new book with one level per side, both
    /// with Id "0" and timed with quote.Time; Level2Dom is left unchanged.
    /// </summary>
    public void ProcessQuote(Quote quote)
    {
        if (GenerateLevel2FromLevel1)
        {
            pushDom(new DomWrapper
            {
                SymbolId = MessageSymbol.Id,
                QuoteTime = quote.Time,
                Asks = new List<PriceLevelItem> { new PriceLevelItem { Id = "0", Price = quote.Ask, Size = quote.AskSize } },
                Bids = new List<PriceLevelItem> { new PriceLevelItem { Id = "0", Price = quote.Bid, Size = quote.BidSize } }
            });
        }
    }

    /// <summary>
    /// Replaces both sides completely, copying each level and sorting it, and leaves the book's
    /// QuoteTime as it was.
    /// </summary>
    public void ProcessQuote(DOMQuote domQuote)
    {
        GenerateLevel2FromLevel1 = false;
        Level2Dom.Asks = domQuote.Asks.Select(l => new PriceLevelItem { Id = l.Id, Price = l.Price, Size = l.Size })
            .OrderBy(l => l.Price).ToList();
        Level2Dom.Bids = domQuote.Bids.Select(l => new PriceLevelItem { Id = l.Id, Price = l.Price, Size = l.Size })
            .OrderByDescending(l => l.Price).ToList();

        pushDom(Level2Dom);
    }

    /// <summary>
    /// Applies one change, matched by Id within its side, and pushes the book even when nothing
    /// changed, for example for an unknown id that is closed or any other price type.
    /// </summary>
    public void ProcessQuote(Level2Quote level2Quote)
    {
        GenerateLevel2FromLevel1 = false;

        switch (level2Quote.PriceType)
        {
            case QuotePriceType.Bid:
            {
                int index = Level2Dom.Bids.FindIndex(l => l.Id == level2Quote.Id);
                if (index >= 0)
                {
                    // A closed level or a size of zero removes an existing level.
                    if (level2Quote.Closed || level2Quote.Size == 0)
                    {
                        Level2Dom.Bids.RemoveAt(index);
                    }
                    else if (Level2Dom.Bids[index].Price != level2Quote.Price)
                    {
                        // A price change removes the level and re-inserts it at its sorted place;
                        // an unchanged price replaces the level in place.
                        Level2Dom.Bids.RemoveAt(index);
                        AddByValueRescending(Level2Dom.Bids, new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size });
                    }
                    else
                    {
                        Level2Dom.Bids[index] = new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size };
                    }
                }
                else
                {
                    if (!level2Quote.Closed && level2Quote.Size != 0)
                    {
                        AddByValueRescending(Level2Dom.Bids, new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size });
                    }
                }

                break;
            }
            case QuotePriceType.Ask:
            {
                int index = Level2Dom.Asks.FindIndex(l => l.Id == level2Quote.Id);
                if (index >= 0)
                {
                    if (level2Quote.Closed || level2Quote.Size == 0)
                    {
                        Level2Dom.Asks.RemoveAt(index);
                    }
                    else if (Level2Dom.Asks[index].Price != level2Quote.Price)
                    {
                        Level2Dom.Asks.RemoveAt(index);
                        AddByValue(Level2Dom.Asks, new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size });
                    }
                    else
                    {
                        Level2Dom.Asks[index] = new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size };
                    }
                }
                else
                {
                    if (!level2Quote.Closed && level2Quote.Size != 0)
                    {
                        AddByValue(Level2Dom.Asks, new PriceLevelItem { Id = level2Quote.Id, Price = level2Quote.Price, Size = level2Quote.Size });
                    }
                }

                break;
            }
        }

        if (Level2Dom != null && level2Quote != null)
        {
            // The book is stamped with the current UTC time, not with a time taken from the quote.
            Level2Dom.QuoteTime = Core.Instance.TimeUtils.DateTimeUtcNow;
        }

        pushDom(Level2Dom);
    }

    /// <summary>
    /// Inserts before the first level with a higher price, so equal prices go after existing ones:
    /// inserting 101 into 100, 101, 102 gives index 2.
    /// </summary>
    private static void AddByValue(List<PriceLevelItem> list, PriceLevelItem value)
    {
        int i = 0;
        for (; i < list.Count; i++)
        {
            if (list[i].Price > value.Price)
            {
                break;
            }
        }

        list.Insert(i, value);
    }
    
    /// <summary>
    /// Descending counterpart: inserts before the first level with a lower price, so inserting 101
    /// into 102, 101, 100 gives index 2.
    /// </summary>
    private static void AddByValueRescending(List<PriceLevelItem> list, PriceLevelItem value)
    {
        int i = 0;
        for (; i < list.Count; i++)
        {
            if (list[i].Price < value.Price)
            {
                break;
            }
        }

        list.Insert(i, value);
    }
}
