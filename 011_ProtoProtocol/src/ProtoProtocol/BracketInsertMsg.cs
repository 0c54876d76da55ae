/*
 * Holds one protobuf message that protobuf-net reads and writes from the ProtoMember tags: three
 * zigzag-encoded longs and a nested BracketStrategyParam. Each field is identified on the wire by
 * its tag number, not by the order of the properties.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class BracketInsertMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _requestId;
        private long _parentOrderId;
        private BracketStrategyParam _bracketStrategy;
        private long _accNumber;

        /// <summary>
        /// ZigZag maps signed values to small unsigned varints, so -1 is sent as 1 and 1 is sent as
        /// 2.
        /// </summary>
        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get { return _requestId; }
            set { _requestId = value; }
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long ParentOrderId
        {
            get { return _parentOrderId; }
            set { _parentOrderId = value; }
        }

        [ProtoMember(3)]
        public BracketStrategyParam BracketStrategy
        {
            get { return _bracketStrategy; }
            set { _bracketStrategy = value; }
        }

        [ProtoMember(4, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        /// <summary>
        /// Keeps fields with unknown tags so they survive a read and a later write; when s is true,
        /// the store is created if it does not exist yet.
        /// </summary>
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
