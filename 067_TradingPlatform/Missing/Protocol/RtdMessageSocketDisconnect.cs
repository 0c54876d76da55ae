// The RTD wire protocol (TradingPlatform.RTD.Protocol, absent), written from its callers in 067.
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

/// <summary>The spreadsheet side closes the connection.</summary>
[ProtoContract]
public sealed class RtdMessageSocketDisconnect : RtdMessageBase
{
}
