// The RTD wire protocol (assembly TradingPlatform.RTD.Protocol of the program, absent from the repository), written
// from its callers in 067: each message is one protobuf body of RtdMessageBase (its subtype carried as a nested
// field), framed by a 4-byte length header (ProtobufPacketSeparator).
using ProtoBuf;

namespace TradingPlatform.RTD.Protocol;

[ProtoContract]
[ProtoInclude(10, typeof(RtdMessageDataBase))]
[ProtoInclude(11, typeof(RtdMessageSocketHeartBeat))]
[ProtoInclude(12, typeof(RtdMessageSocketDisconnect))]
public abstract class RtdMessageBase
{
}
