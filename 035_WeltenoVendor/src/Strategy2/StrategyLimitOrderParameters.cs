/*
 * Protobuf message of limit-order settings for one node of a strategy, addressed by NodeIndex.
 * Each optional scalar keeps presence in a nullable backing field: its getter returns a default
 * when unset, its ShouldSerialize method tells protobuf-net whether to write it, and its Reset
 * method clears it. The mode fields are plain uints whose values are named in the nested enums,
 * but nothing here converts or checks them.
 */
using ProtoBuf;
using System.Collections.Generic;

namespace Strategy2
{
    [ProtoContract]
    public class StrategyLimitOrderParameters :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private bool? __pbn__ReplenishOnPrimaryFill;
        private uint? __pbn__overfill_mode;
        private uint? __pbn__align_to_strategy_lots;
        private uint? __pbn__pricing_method;
        private double? __pbn__IcebergHungLotsLimit;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Required, so protobuf-net writes it even when it is 0.
        /// </summary>
        [ProtoMember(1, Name = "node_index", IsRequired = true)]
        public uint NodeIndex { get; set; }

        /// <summary>
        /// TwosComplement on a bool just gives a one-byte varint of 0 or 1.
        /// </summary>
        [ProtoMember(2, IsRequired = false, Name = "replenish_on_primary_fill", DataFormat = DataFormat.TwosComplement)]
        public bool ReplenishOnPrimaryFill
        {
            get => this.__pbn__ReplenishOnPrimaryFill ?? false;
            set => this.__pbn__ReplenishOnPrimaryFill = new bool?(value);
        }

        public bool ShouldSerializeReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill.HasValue;

        public void ResetReplenishOnPrimaryFill() => this.__pbn__ReplenishOnPrimaryFill = new bool?();

        /// <summary>
        /// Unset reads as 0, which no OverfillMode member uses, so test
        /// ShouldSerializeoverfill_mode rather than the value to learn whether it was set.
        /// </summary>
        [ProtoMember(3)]
        public uint overfill_mode
        {
            get => this.__pbn__overfill_mode ?? 0U;
            set => this.__pbn__overfill_mode = new uint?(value);
        }

        public bool ShouldSerializeoverfill_mode() => this.__pbn__overfill_mode.HasValue;

        public void Resetoverfill_mode() => this.__pbn__overfill_mode = new uint?();

        /// <summary>
        /// Same pattern as overfill_mode: unset reads as 0 and presence is tracked in the nullable
        /// field.
        /// </summary>
        [ProtoMember(4)]
        public uint align_to_strategy_lots
        {
            get => this.__pbn__align_to_strategy_lots ?? 0U;
            set => this.__pbn__align_to_strategy_lots = new uint?(value);
        }

        public bool ShouldSerializealign_to_strategy_lots() => this.__pbn__align_to_strategy_lots.HasValue;

        public void Resetalign_to_strategy_lots() => this.__pbn__align_to_strategy_lots = new uint?();

        /// <summary>
        /// Stored as a raw uint; to set it from the enum, cast it, e.g.
        /// (uint)PricingMethod.PricingMethodAverageOrderPrice gives 2.
        /// </summary>
        [ProtoMember(5)]
        public uint pricing_method
        {
            get => this.__pbn__pricing_method ?? 0U;
            set => this.__pbn__pricing_method = new uint?(value);
        }

        public bool ShouldSerializepricing_method() => this.__pbn__pricing_method.HasValue;

        public void Resetpricing_method() => this.__pbn__pricing_method = new uint?();

        /// <summary>
        /// Optional sub-message with no presence flag of its own; leaving it null means nothing is
        /// written for tag 6.
        /// </summary>
        [ProtoMember(6, IsRequired = false, Name = "price_shifting", DataFormat = DataFormat.Default)]
        public PriceShifting PriceShifting { get; set; }

        /// <summary>
        /// Declared before tag 7 but numbered 8; tag numbers, not declaration order, identify
        /// fields on the wire.
        /// </summary>
        [ProtoMember(8, IsRequired = false, Name = "iceberg_hung_lots_limit")]
        public double IcebergHungLotsLimit
        {
            get => this.__pbn__IcebergHungLotsLimit ?? 0.0;
            set => this.__pbn__IcebergHungLotsLimit = new double?(value);
        }

        public bool ShouldSerializeIcebergHungLotsLimit() => this.__pbn__IcebergHungLotsLimit.HasValue;

        public void ResetIcebergHungLotsLimit() => this.__pbn__IcebergHungLotsLimit = new double?();

        /// <summary>
        /// Created with the object and get-only, so deserialization appends into it and it is never
        /// null.
        /// </summary>
        [ProtoMember(7, Name = "leg_descriptions")]
        public List<LimitOrderLegDescription> LegDescriptions { get; } = new List<LimitOrderLegDescription>();
        /// <summary>
        /// Its values match the numbers stored in overfill_mode; casting a received uint outside 1
        /// to 3 back to this enum gives an undefined value rather than an error.
        /// </summary>
        [ProtoContract(Name = "OverfillMode")]
        public enum OverfillMode
        {
            [ProtoEnum(Name = "OVERFILL_MODE_MANUAL")]
            OverfillModeManual = 1,
            [ProtoEnum(Name = "OVERFILL_MODE_AUTOMATIC_HEDGING")]
            OverfillModeAutomaticHedging = 2,
            [ProtoEnum(Name = "OVERFILL_MODE_AVOID_OVERFILLS")]
            OverfillModeAvoidOverfills = 3,
        }

        [ProtoContract(Name = "AlignToStrategyLots")]
        public enum AlignToStrategyLots
        {
            [ProtoEnum(Name = "ALIGN_TO_STRATEGY_LOTS_NONE")]
            AlignToStrategyLotsNone = 1,
            [ProtoEnum(Name = "ALIGN_TO_STRATEGY_LOTS_SECONDARY_ONLY")]
            AlignToStrategyLotsSecondaryOnly = 2,
            [ProtoEnum(Name = "ALIGN_TO_STRATEGY_LOTS_ALL")]
            AlignToStrategyLotsAll = 3,
        }

        [ProtoContract(Name = "PricingMethod")]
        public enum PricingMethod
        {
            [ProtoEnum(Name = "PRICING_METHOD_INDEPENDENT_LOT_PRICE")]
            PricingMethodIndependentLotPrice = 1,
            [ProtoEnum(Name = "PRICING_METHOD_AVERAGE_ORDER_PRICE")]
            PricingMethodAverageOrderPrice = 2,
        }
    }
}
