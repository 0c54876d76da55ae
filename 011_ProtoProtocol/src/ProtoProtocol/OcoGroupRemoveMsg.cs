/*
 * Holds three zigzag-encoded longs as one protobuf message: a request id, an account number and an
 * OCO group id, which OcoGroupReportMsg also carries under tag 3.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OcoGroupRemoveMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _requestId;
        private long _accNumber;
        private long _ocoGroupId;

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

        /// <summary>
        /// ZigZag keeps negative ids short: -1 goes out as the varint 1.
        /// </summary>
        [ProtoMember(3, DataFormat = DataFormat.ZigZag)]
        public long OcoGroupId
        {
            get { return _ocoGroupId; }
            set { _ocoGroupId = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
