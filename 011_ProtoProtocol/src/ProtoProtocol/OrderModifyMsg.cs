/*
 * Holds seven fields as one protobuf message: a contract id, OrgServerId, a new client sequence
 * number, a quantity, Price, an account number and LimitPrice. Its tags differ from
 * OrderInsertMsg: tag 2 is SeqClientId there and OrgServerId here, so the two layouts must not be
 * mixed up.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OrderModifyMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _contractId;
        private long _orgServerId;
        private int _newSeqClientId;
        private int _quantity;
        private double _price;
        private long _accNumber;
        private double _limitPrice;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long ContractId
        {
            get { return _contractId; }
            set { _contractId = value; }
        }

        /// <summary>
        /// OrderRemoveMsg carries a long with the same name under tag 1; zigzag encoding keeps
        /// negative ids short.
        /// </summary>
        [ProtoMember(2, DataFormat = DataFormat.ZigZag)]
        public long OrgServerId
        {
            get { return _orgServerId; }
            set { _orgServerId = value; }
        }

        /// <summary>
        /// NewSeqClientId and Quantity are plain varints, so a negative number takes ten bytes on
        /// the wire.
        /// </summary>
        [ProtoMember(3)]
        public int NewSeqClientId
        {
            get { return _newSeqClientId; }
            set { _newSeqClientId = value; }
        }

        [ProtoMember(4)]
        public int Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        [ProtoMember(5)]
        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }

        [ProtoMember(6, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        /// <summary>
        /// This is a fixed 8-byte double, and a reader sees 0 when the tag is absent.
        /// </summary>
        [ProtoMember(7)]
        public double LimitPrice
        {
            get { return _limitPrice; }
            set { _limitPrice = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
