// The RTD wire protocol (TradingPlatform.RTD.Protocol, absent), written from its callers in 067.
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

/// <summary>The spreadsheet asks for a topic: Strings are the RTD formula's topic arguments.</summary>
[ProtoContract]
public sealed class RtdMessageDataConnect : RtdMessageDataBase
{
    [ProtoMember(1)]
    public List<string> Strings { get; set; } = new List<string>();
}
