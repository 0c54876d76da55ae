/*
 * Protobuf message of stop-order settings for one strategy node: the node index, a required stop
 * side, and an optional flag with tracked presence.
 */
using ProtoBuf;

namespace Strategy2
{
    [ProtoContract]
    public class StrategyStopOrderParameters :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private bool? __pbn__ReplenishOnPrimaryFill;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        [ProtoMember(1, Name = "node_index", IsRequired = true)]
        public uint NodeIndex { get; set; }

        /// <summary>
        /// Required and stored as a raw uint with no presence tracking, so a property never
        /// assigned goes out as 0, which is neither StopSide member.
        /// </summary>
        [ProtoMember(2, IsRequired = true, Name = "stop_side", DataFormat = DataFormat.TwosComplement)]
        public uint stop_side { get; set; }

        [ProtoMember(3, IsRequired = false, Name = "replenish_on_primary_fill", DataFormat = DataFormat.TwosComplement)]
        public bool ReplenishOnPrimaryFill
        {
            get => this.__pbn__ReplenishOnPrimaryFill ?? false;
            set => this.__pbn__ReplenishOnPrimaryFill = new bool?(value);
        }

        public bool ShouldSerializeReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill.HasValue;

        public void ResetReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill = new bool?();

        /// <summary>
        /// Numbers to store in stop_side, e.g. (uint)StopSide.StopSideAsk is 2; casting an
        /// out-of-range received value back yields an undefined enum value, not an exception.
        /// </summary>
        [ProtoContract(Name = "StopSide")]
        public enum StopSide
        {
            [ProtoEnum(Name = "STOP_SIDE_BID")]
            StopSideBid = 1,
            [ProtoEnum(Name = "STOP_SIDE_ASK")]
            StopSideAsk = 2,
        }
    }
}
