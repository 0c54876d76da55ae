// The RTD wire protocol (TradingPlatform.RTD.Protocol, absent), written from its callers in 067.
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

/// <summary>A message about one topic (one RTD cell of the spreadsheet).</summary>
[ProtoContract]
[ProtoInclude(10, typeof(RtdMessageDataConnect))]
[ProtoInclude(11, typeof(RtdMessageDataDisconnect))]
[ProtoInclude(12, typeof(RtdMessageDataUpdate<double>))]
[ProtoInclude(13, typeof(RtdMessageDataUpdate<string>))]
[ProtoInclude(14, typeof(RtdMessageDataUpdate<DateTime>))]
public abstract class RtdMessageDataBase : RtdMessageBase
{
    [ProtoMember(1)]
    public int TopicId { get; set; }
}
