// The RTD wire protocol (TradingPlatform.RTD.Protocol, absent), written from its callers in 067.
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

/// <summary>A new value of a topic (a number, a time, or a text such as an error message).</summary>
[ProtoContract]
public sealed class RtdMessageDataUpdate<T> : RtdMessageDataBase
{
    [ProtoMember(1)]
    public T Data { get; set; }
}
