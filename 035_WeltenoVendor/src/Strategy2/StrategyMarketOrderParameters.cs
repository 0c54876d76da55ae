/*
 * Protobuf message of market-order settings for one strategy node: a required node index and an
 * optional flag whose presence is tracked in a nullable field.
 */
using ProtoBuf;

#nullable enable

namespace Strategy2
{
    [ProtoContract]
    public class StrategyMarketOrderParameters :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        /// <summary>
        /// Null means unset; the property then reads false and
        /// ShouldSerializeReplenishOnPrimaryFill returns false, so assigning false explicitly is
        /// the only way to send a false value.
        /// </summary>
        private bool? __pbn__ReplenishOnPrimaryFill;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        [ProtoMember(1, Name = "node_index", IsRequired = true)]
        public uint NodeIndex { get; set; }

        [ProtoMember(2, IsRequired = false, Name = "replenish_on_primary_fill", DataFormat = DataFormat.TwosComplement)]
        public bool ReplenishOnPrimaryFill
        {
            get => this.__pbn__ReplenishOnPrimaryFill ?? false;
            set => this.__pbn__ReplenishOnPrimaryFill = new bool?(value);
        }

        public bool ShouldSerializeReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill.HasValue;

        public void ResetReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill = new bool?();
    }
}
