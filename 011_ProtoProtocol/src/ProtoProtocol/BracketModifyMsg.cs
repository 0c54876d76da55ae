/*
 * Holds one protobuf message that pairs ParentOrderId and BracketId with a nested BracketParam, a
 * client id and an account number. The longs use zigzag encoding and the int uses a plain varint.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class BracketModifyMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _parentOrderId;
        private long _bracketId;
        private BracketParam _bracketParam;
        private int _clientId;
        private long _accNumber;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long ParentOrderId
        {
            get { return _parentOrderId; }
            set { _parentOrderId = value; }
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long BracketId
        {
            get { return _bracketId; }
            set { _bracketId = value; }
        }

        [ProtoMember(3)]
        public BracketParam BracketParam
        {
            get { return _bracketParam; }
            set { _bracketParam = value; }
        }

        /// <summary>
        /// ClientId uses the default int encoding rather than ZigZag, so a negative value takes ten
        /// bytes on the wire, while zero and small positive values take one.
        /// </summary>
        [ProtoMember(4)]
        public int ClientId
        {
            get { return _clientId; }
            set { _clientId = value; }
        }

        [ProtoMember(5, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        /// <summary>
        /// When s is true, the extension store is created on demand; it holds unknown fields from a
        /// peer so they are written back out unchanged.
        /// </summary>
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
