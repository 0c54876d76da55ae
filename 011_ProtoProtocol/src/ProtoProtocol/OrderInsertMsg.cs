/*
 * Holds one order as a protobuf message: contract and account ids, a client sequence number, a
 * quantity, Price and LimitPrice, an OrderTypeEnum, a nested BracketStrategyParam and a reference
 * position id. The longs use zigzag encoding, the ints are plain varints and the doubles are fixed
 * 8-byte values.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class OrderInsertMsg : IExtensible
    {
        private IExtension extensionObject;
        private long _contractId;
        private int _seqClientId;
        private int _quantity;
        private double _price;
        private OrderTypeEnum _orderType;
        private long _accNumber;
        private double _limitPrice;
        private BracketStrategyParam _bracketStrategy;
        private long _refPositionId;

        [ProtoMember(1, DataFormat = DataFormat.ZigZag)]
        public long ContractId
        {
            get { return _contractId; }
            set { _contractId = value; }
        }

        /// <summary>
        /// SeqClientId and Quantity use the default int encoding, so a negative value costs ten
        /// bytes where a zigzag field would need one.
        /// </summary>
        [ProtoMember(2)]
        public int SeqClientId
        {
            get { return _seqClientId; }
            set { _seqClientId = value; }
        }

        [ProtoMember(3)]
        public int Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        /// <summary>
        /// Price and LimitPrice are separate fixed 64-bit fields; the class does not pick which one
        /// applies for a given OrderType.
        /// </summary>
        [ProtoMember(4)]
        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }

        [ProtoMember(5)]
        public OrderTypeEnum OrderType
        {
            get { return _orderType; }
            set { _orderType = value; }
        }

        [ProtoMember(6, DataFormat = DataFormat.ZigZag)]
        public long AccNumber
        {
            get { return _accNumber; }
            set { _accNumber = value; }
        }

        [ProtoMember(7)]
        public double LimitPrice
        {
            get { return _limitPrice; }
            set { _limitPrice = value; }
        }

        /// <summary>
        /// This is the same nested type that BracketInsertMsg sends; when it is left null, it is
        /// not written, and a reader gets null back.
        /// </summary>
        [ProtoMember(8)]
        public BracketStrategyParam BracketStrategy
        {
            get { return _bracketStrategy; }
            set { _bracketStrategy = value; }
        }

        /// <summary>
        /// A peer that leaves tag 9 out gives 0 here.
        /// </summary>
        [ProtoMember(9, DataFormat = DataFormat.ZigZag)]
        public long RefPositionId
        {
            get { return _refPositionId; }
            set { _refPositionId = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
