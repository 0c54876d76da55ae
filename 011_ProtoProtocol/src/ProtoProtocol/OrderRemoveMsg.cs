/*
 * Holds two zigzag-encoded longs, OrgServerId and AccNumber, as one protobuf message; tags 1 and 2
 * must stay fixed for peers to read it.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OrderRemoveMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _orgServerId;
        private long _accNumber;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long OrgServerId
        {
            get { return _orgServerId; }
            set { _orgServerId = value; }
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        /// <summary>
        /// Keeps unknown fields from a peer so they are written back unchanged when the message is
        /// serialized again.
        /// </summary>
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
