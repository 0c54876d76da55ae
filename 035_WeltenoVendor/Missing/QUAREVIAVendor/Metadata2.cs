// Contract metadata of the web API (namespace Metadata2), absent from the repository though many of its messages
// name it. Written from the vendor's use (symbols, prices, sessions, options); field numbers are this program's own.
using ProtoBuf;

namespace Metadata2
{
    /// <summary>
    /// One contract. Prices travel as integers: a price is the scaled value times <see cref="CorrectPriceScale"/>
    /// (e.g. 425025 at 0.01 is 4250.25).
    /// </summary>
    [ProtoContract]
    public class ContractMetadata
    {
        [ProtoMember(1)] public uint ContractId { get; set; }
        [ProtoMember(2)] public string ContractSymbol { get; set; }
        [ProtoMember(3)] public double CorrectPriceScale { get; set; }
        [ProtoMember(4)] public double TickSize { get; set; }
        [ProtoMember(5)] public double TickValue { get; set; }
        [ProtoMember(6)] public string Title { get; set; }
        [ProtoMember(7)] public string Description { get; set; }
        [ProtoMember(8)] public string Currency { get; set; }
        [ProtoMember(9)] public string ForeignCurrency { get; set; }
        [ProtoMember(10)] public long MarketDataDelay { get; set; }
        [ProtoMember(11)] public int SessionInfoId { get; set; }
        [ProtoMember(12)] public string MaturityMonthYear { get; set; }
        [ProtoMember(13)] public string CfiCode { get; set; }
        [ProtoMember(14)] public string Isin { get; set; }
        [ProtoMember(15)] public Quarevia.Decimal TradeSizeIncrement { get; set; }
        [ProtoMember(16)] public string ShortInstrumentGroupName { get; set; }
        [ProtoMember(17)] public long LastTradingDate { get; set; }
        [ProtoMember(18)] public string UnderlyingContractSymbol { get; set; }
        [ProtoMember(19)] public string OptionMaturityId { get; set; }
        [ProtoMember(20)] public double StrikePrice { get; set; }
    }

    /// <summary>A security (a group of contracts) as symbol browsing names it; nothing reads its members here.</summary>
    [ProtoContract]
    public class SecurityMetadata
    {
        [ProtoMember(1)] public string SecurityId { get; set; }
        [ProtoMember(2)] public string Name { get; set; }
    }
}
