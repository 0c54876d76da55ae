// The RTD wire protocol (TradingPlatform.RTD.Protocol, absent), written from its callers in 067.
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

/// <summary>Sent every 30 s so that the other side sees the socket is alive.</summary>
[ProtoContract]
public sealed class RtdMessageSocketHeartBeat : RtdMessageBase
{
}
