/*
 * Holds one order-book snapshot for a symbol as a protobuf contract and turns it into platform
 * quotes. GetGeneratedQuotesLevel1 reduces it to the first bid and ask entries, while
 * GetGeneratedQuotesLevel2 converts every entry. Both stamp their results with SymbolId and
 * QuoteTime, and a deserialization callback replaces null lists so the Level 2 conversion can
 * iterate them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using ProtoBuf;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using Level2Quote = TradingPlatform.BusinessLayer.Level2Quote;
namespace EmulatorBasedHelper;

[ProtoContract]
public sealed class DomWrapper
{
    [ProtoMember(1)]
    public DateTime QuoteTime { get; set; }
    [ProtoMember(2)]
    public string SymbolId { get; set; }
    [ProtoMember(3)]
    public List<PriceLevelItem> Bids { get; set; }
    [ProtoMember(4)]
    public List<PriceLevelItem> Asks { get; set; }

    public Quote GetGeneratedQuotesLevel1()
    {
        // A side whose list is null or empty keeps NaN price and size. The first stored entry is
        // taken as the top level, and nothing here sorts. Example: Asks empty and Bids starting
        // {99.5, 3} gives bid 99.5 size 3, ask NaN.
        double askPrice = double.NaN;
        double askVolume = double.NaN;
        double bidPrice = double.NaN;
        double bidVolume = double.NaN;

        //asksList
        var minAskLevel = Asks?.FirstOrDefault();
        if (minAskLevel != null)
        {
            askPrice = minAskLevel.Price;
            askVolume = minAskLevel.Size;
        }

        //bidsList
        var maxBidLevel = Bids?.FirstOrDefault();
        if (maxBidLevel != null)
        {
            bidPrice = maxBidLevel.Price;
            bidVolume = maxBidLevel.Size;
        }

        return new Quote(SymbolId, bidPrice, bidVolume, askPrice, askVolume, QuoteTime);
    }

    public DOMQuote GetGeneratedQuotesLevel2()
    {
        // Calls Select without null checks, so Asks and Bids must be non-null here; each entry
        // keeps its Id.
        return new DOMQuote(SymbolId, QuoteTime)
        {
            Asks = Asks.Select(ask => new Level2Quote(QuotePriceType.Ask, SymbolId, ask.Id, ask.Price, ask.Size, QuoteTime)).ToList(),
            Bids = Bids.Select(bid => new Level2Quote(QuotePriceType.Bid, SymbolId, bid.Id, bid.Price, bid.Size, QuoteTime)).ToList(),
        };
    }

    [OnDeserialized]
    private void HandleSerializationMismatch(StreamingContext context)
    {
        // Neither list has an initializer, so a list absent from the stream leaves its property
        // null; this swaps in an empty list.
        if (Bids == null)
            Bids = new List<PriceLevelItem>(0);

        if (Asks == null)
            Asks = new List<PriceLevelItem>(0);
    }
}
