/*
 * Holds a request id, an account number, a GroupTypeEnum and an array of linked order ids as one
 * protobuf message. The longs use zigzag encoding.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OcoGroupCreateMsg : IExtensible
    {
        [ProtoContract]
        public enum GroupTypeEnum
        {
            /// <summary>
            /// StopsLimits is the zero value, so it is the type of any message that does not set
            /// one.
            /// </summary>
            [ProtoEnum(Name = "STOPS_LIMITS")] StopsLimits = 0,
            [ProtoEnum(Name = "OPPOSITE_QTY")] OppositeQty = 1
        }

        private IExtension extensionObject;
        private long _requestId;
        private long _accNumber;
        private GroupTypeEnum _type;
        private long[] _ocoLinkedOrderIds;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long RequestId
        {
            get { return _requestId; }
            set { _requestId = value; }
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        [ProtoMember(3)]
        public GroupTypeEnum Type
        {
            get { return _type; }
            set { _type = value; }
        }

        /// <summary>
        /// The field is packed: all ids go into one length-delimited block of zigzag varints. For
        /// example, ids 5 and -2 become a length of 2 followed by the bytes 10 and 3.
        /// </summary>
        [ProtoMember(4, DataFormat = DataFormat.ZigZag, IsPacked = true)]
        public long[] OcoLinkedOrderIds
        {
            // If no tag 4 appears on the wire, the array stays null, so readers should check for
            // null before they iterate.
            get { return _ocoLinkedOrderIds; }
            set { _ocoLinkedOrderIds = value; }
        }
        
        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
