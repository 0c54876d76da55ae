// Written from the vendor's callers: the envelope of every open-API message (payload type, serialized payload,
// the client's message id) and the heartbeat event. Field numbers are this program's own.
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract]
    public class ProtoMessage
    {
        [ProtoMember(1, IsRequired = true)] public uint payloadType { get; set; }
        [ProtoMember(2)] public byte[] Payload { get; set; }
        public bool ShouldSerializePayload() => this.Payload != null;
        [ProtoMember(3)] public string clientMsgId { get; set; }
    }

    [ProtoContract]
    public class ProtoHeartbeatEvent
    {
        [ProtoMember(1)] public ProtoPayloadType payloadType { get; set; } = ProtoPayloadType.HeartbeatEvent;
    }
}
