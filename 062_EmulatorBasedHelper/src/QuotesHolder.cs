/*
 * Holds a DOM snapshot, a Last quote and a Mark quote, any of which may be null.
 */
using System;
using ProtoBuf;
using TradingPlatform.BusinessLayer;
namespace EmulatorBasedHelper;

[ProtoContract]
public sealed class QuotesHolder
{
    [ProtoMember(1)]
    public DomWrapper Dom { get; set; }
    [ProtoMember(2)]
    public Last Last { get; set; }
    [ProtoMember(3)]
    public Mark Mark { get; set; }
    /// <summary>
    /// Takes the first non-null source in the order Dom, Last, Mark; with all three null it returns
    /// DateTime.MaxValue.
    /// </summary>
    public DateTime QuoteTime => this.Dom?.QuoteTime
                                        ?? ((MessageQuote)this.Last)?.Time
                                        ?? ((MessageQuote)this.Mark)?.Time
                                        ?? DateTime.MaxValue;
}
