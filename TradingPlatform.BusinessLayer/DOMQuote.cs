using ProtoBuf;

namespace TradingPlatform.BusinessLayer;

/// <summary>A whole snapshot of a symbol's book: bids best first, asks best first.</summary>
[ProtoContract]
public partial class DOMQuote : MessageQuote
{
    [ProtoMember(1)]
    public List<Level2Quote> Bids { get; set; } = new();
    [ProtoMember(2)]
    public List<Level2Quote> Asks { get; set; } = new();

    public DOMQuote()
    { }

    public DOMQuote(string symbolId, DateTime time)
        : base(symbolId, time)
    { }
}
