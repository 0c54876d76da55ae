/*
 * Holds a position id and an account number as two zigzag-encoded longs in one protobuf message,
 * with an extension store that keeps any fields the class does not know.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class PositionFlatMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _positionId;
        private long _accNumber;

        /// <summary>
        /// With ZigZag, -2 is sent as 3 and 2 is sent as 4.
        /// </summary>
        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long PositionId
        {
            get { return _positionId; }
            set { _positionId = value; }
        }

        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
