using ProtoBuf;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A market-data message of one symbol at one time.</summary>
[ProtoContract]
[ProtoInclude(100, typeof(Quote))]
[ProtoInclude(101, typeof(Last))]
[ProtoInclude(102, typeof(Mark))]
[ProtoInclude(103, typeof(DOMQuote))]
[ProtoInclude(104, typeof(Level2Quote))]
[ProtoInclude(105, typeof(DayBar))]
public abstract partial class MessageQuote : Message
{
    [ProtoMember(1)]
    public string SymbolId { get; set; }

    [ProtoMember(2)]
    public DateTime Time { get; set; }

    protected MessageQuote()
    { }

    protected MessageQuote(string symbolId, DateTime time)
    {
        this.SymbolId = symbolId;
        this.Time = time;
    }
}
