/*
 * Describes one bracket leg as a protobuf message with a quantity, a PriceMode, a tick offset and
 * an absolute price. The class does not tie TicksOffset or Price to PriceMode; each is always its
 * own independent field.
 */
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class BracketParam : IExtensible
    {
        [ProtoContract]
        public enum PriceModeEnum
        {
            /// <summary>
            /// Ticks is the zero value, so a new or unset PriceMode reads as Ticks.
            /// </summary>
            Ticks = 0,
            Price = 1
        }

        private IExtension extensionObject;
        private int _quantity;
        private PriceModeEnum _priceMode;
        private int _ticksOffset;
        private double _price;

        [ProtoMember(1)]
        public int Quantity
        {
            get { return _quantity; }
            set { _quantity = value; }
        }

        [ProtoMember(2)]
        public PriceModeEnum PriceMode
        {
            get { return _priceMode; }
            set { _priceMode = value; }
        }

        /// <summary>
        /// This is a plain varint, so an offset of -3 is sent as ten bytes, unlike the zigzag longs
        /// in the message classes.
        /// </summary>
        [ProtoMember(3)]
        public int TicksOffset
        {
            get { return _ticksOffset; }
            set { _ticksOffset = value; }
        }

        /// <summary>
        /// It is sent as a fixed 8-byte double.
        /// </summary>
        [ProtoMember(4)]
        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
