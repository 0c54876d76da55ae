/*
 * Declares protobuf-net contracts for strategy order parameters: trailing settings with optional
 * volume conditions, market-taking parameters, and a GoMarket message that names an account and an
 * order. Required members are plain auto-properties that are always written. Optional scalars use
 * nullable backing fields checked by ShouldSerialize* and cleared by Reset*, so an unset value
 * reads as the type's default but is left off the wire. Each class implements IExtensible, so
 * unknown tags are kept between a read and a later write.
 */
using ProtoBuf;

namespace Strategy2
{
    [ProtoContract]
    public class SecondaryOrdersTrailing: IExtensible
    {
        /// <summary>
        /// Creates or gets extension object associated with this instance.
        /// </summary>
        /// <param name="createIfMissing"><see langword="true"/> to create extension object if it doesn't exist.</param>
        ///<returns></returns>
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// Both required members are written even when they are 0; TrailingPeg is kept as a raw
        /// uint code.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"trailing_offset")]
        public double TrailingOffset {get; set;}
        [ProtoMember(2, IsRequired = true, Name = @"trailing_peg")]
        public uint TrailingPeg {get; set;}
        private IExtension __pbn__extensionData;
        /// <summary>
        /// InitialOffset and MaxTrail read 0.0 when unset; call ShouldSerializeInitialOffset or
        /// ShouldSerializeMaxTrail to tell unset from an explicit zero.
        /// </summary>
        private double? __pbn__InitialOffset;
        [ProtoMember(3, IsRequired = false, Name = @"initial_offset")]
        public double InitialOffset
        {
            get => __pbn__InitialOffset ?? default(double);
            set => __pbn__InitialOffset = value;
        }
        public bool ShouldSerializeInitialOffset() => __pbn__InitialOffset != null;
        public void ResetInitialOffset() => __pbn__InitialOffset = null;

        private double? __pbn__MaxTrail;
        [ProtoMember(4, IsRequired = false, Name = @"max_trail")]
        public double MaxTrail
        {
            get => __pbn__MaxTrail ?? default(double);
            set => __pbn__MaxTrail = value;
        }
        public bool ShouldSerializeMaxTrail() => __pbn__MaxTrail != null;
        public void ResetMaxTrail() => __pbn__MaxTrail = null;

        /// <summary>
        /// Marked Obsolete, so any use draws a warning; the member still reads and writes tag 5 for
        /// messages that carry it.
        /// </summary>
        private uint? __pbn__Uint32ConditionAbsoluteVolume;
        [ProtoMember(5, IsRequired = false, Name = @"uint32_condition_absolute_volume")]
        [global::System.Obsolete]
        public uint Uint32ConditionAbsoluteVolume
        {
            get => __pbn__Uint32ConditionAbsoluteVolume ?? default(uint);
            set => __pbn__Uint32ConditionAbsoluteVolume = value;
        }
        public bool ShouldSerializeUint32ConditionAbsoluteVolume() => __pbn__Uint32ConditionAbsoluteVolume != null;
        public void ResetUint32ConditionAbsoluteVolume() => __pbn__Uint32ConditionAbsoluteVolume = null;

        /// <summary>
        /// Uses tag 8 although it is declared between tags 5 and 6. As a Quarevia.Decimal reference
        /// it is null when absent, so it needs no ShouldSerialize method.
        /// </summary>
        [ProtoMember(8, IsRequired = false, Name = @"condition_absolute_volume")]
        public Quarevia.Decimal ConditionAbsoluteVolume {get; set;}
        /// <summary>
        /// Both ratio fields read 0.0 when unset and are written only after a value has been
        /// assigned.
        /// </summary>
        private double? __pbn__ConditionOppositeVolumeRatio;
        [ProtoMember(6, IsRequired = false, Name = @"condition_opposite_volume_ratio")]
        public double ConditionOppositeVolumeRatio
        {
            get => __pbn__ConditionOppositeVolumeRatio ?? default(double);
            set => __pbn__ConditionOppositeVolumeRatio = value;
        }
        public bool ShouldSerializeConditionOppositeVolumeRatio() => __pbn__ConditionOppositeVolumeRatio != null;
        public void ResetConditionOppositeVolumeRatio() => __pbn__ConditionOppositeVolumeRatio = null;

        private double? __pbn__ConditionBbaVolumeRatio;
        [ProtoMember(7, IsRequired = false, Name = @"condition_bba_volume_ratio")]
        public double ConditionBbaVolumeRatio
        {
            get => __pbn__ConditionBbaVolumeRatio ?? default(double);
            set => __pbn__ConditionBbaVolumeRatio = value;
        }
        public bool ShouldSerializeConditionBbaVolumeRatio() => __pbn__ConditionBbaVolumeRatio != null;
        public void ResetConditionBbaVolumeRatio() => __pbn__ConditionBbaVolumeRatio = null;

    }

    [ProtoContract]
    public class MarketTakingParameters: IExtensible
    {
        /// <summary>
        /// The enum starts at 1 and has no zero member, while OrderType is a required uint
        /// defaulting to 0. A new instance therefore holds 0, which matches neither LMT (1) nor MKT
        /// (2) until OrderType is assigned.
        /// </summary>
        [ProtoContract]
        public enum MarketTakingLimitOrderType
        {
            
            [ProtoEnum(Name = "MARKET_TAKING_LIMIT_ORDER_TYPE_LMT")]
            MarketTakingLimitOrderTypeLmt = 1,
                        
            [ProtoEnum(Name = "MARKET_TAKING_LIMIT_ORDER_TYPE_MKT")]
            MarketTakingLimitOrderTypeMkt = 2,
        }

        /// <summary>
        /// Creates or gets extension object associated with this instance.
        /// </summary>
        /// <param name="createIfMissing"><see langword="true"/> to create extension object if it doesn't exist.</param>
        ///<returns></returns>
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// AllocationPercent and WorkingTimeout are required, so they are written even when they
        /// are zero.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"allocation_percent")]
        public double AllocationPercent {get; set;}
        [ProtoMember(2, IsRequired = true, Name = @"working_timeout")]
        public uint WorkingTimeout {get; set;}
        [ProtoMember(3, IsRequired = true, Name = @"order_type")]
        public uint OrderType {get; set;}
        private IExtension __pbn__extensionData;
    }

    /// <summary>
    /// Identifies an order by the required AccountId and OrderId, with an optional HangId and two
    /// optional time fields.
    /// </summary>
    [ProtoContract]
    public class GoMarket: IExtensible
    {
        /// <summary>
        /// Creates or gets extension object associated with this instance.
        /// </summary>
        /// <param name="createIfMissing"><see langword="true"/> to create extension object if it doesn't exist.</param>
        ///<returns></returns>
        IExtension IExtensible.GetExtensionObject(bool createIfMissing) => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
          
        /// <summary>
        /// ZigZag (sint32) encoding keeps negative values compact; any reader must decode tag 1 as
        /// sint32, or the value comes out wrong.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
        public int AccountId {get; set;}
        [ProtoMember(2, IsRequired = true, Name = @"order_id")]
        public string OrderId {get; set;}
        private IExtension __pbn__extensionData;
        /// <summary>
        /// Optional and ZigZag encoded like AccountId; unset reads as 0, which only
        /// ShouldSerializeHangId distinguishes from an explicit 0.
        /// </summary>
        private int? __pbn__HangId;
        [ProtoMember(3, IsRequired = false, Name = @"hang_id", DataFormat = DataFormat.ZigZag)]
        public int HangId
        {
            get => __pbn__HangId ?? default(int);
            set => __pbn__HangId = value;
        }
        public bool ShouldSerializeHangId() => __pbn__HangId != null;
        public void ResetHangId() => __pbn__HangId = null;

        /// <summary>
        /// Obsolete long-valued time at tag 4; WhenUtcTimestamp at tag 5 carries a DateTime
        /// alongside it.
        /// </summary>
        private long? __pbn__WhenUtcTime;
        [ProtoMember(4, IsRequired = false, Name = @"when_utc_time", DataFormat = DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long WhenUtcTime
        {
            get => __pbn__WhenUtcTime ?? default(long);
            set => __pbn__WhenUtcTime = value;
        }
        public bool ShouldSerializeWhenUtcTime() => __pbn__WhenUtcTime != null;
        public void ResetWhenUtcTime() => __pbn__WhenUtcTime = null;

        /// <summary>
        /// Null leaves tag 5 off the wire; a non-null value is encoded as a
        /// google.protobuf.Timestamp, which stores seconds and nanoseconds since the Unix epoch.
        /// </summary>
        [ProtoMember(5, IsRequired = false, Name = @"when_utc_timestamp", DataFormat = DataFormat.WellKnown)]
        public global::System.DateTime? WhenUtcTimestamp {get; set;}
    }

}
