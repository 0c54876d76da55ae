/*
 * Defines protobuf-net message contracts for strategy order settings: price shifting, primary
 * order sniping, and limit or market secondary orders. Each class implements IExtensible so fields
 * it does not declare are kept and written back on re-serialization. Optional scalars sit in
 * nullable backing fields, which lets protobuf-net tell an unset field from one explicitly set to
 * zero.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using ProtoBuf;

namespace Strategy2
{
    [ProtoContract]
    public class PriceShifting: IExtensible
    {
        /// <summary>
        /// Holds unrecognised fields read from the wire, created on demand by
        /// Extensible.GetExtensionObject.
        /// </summary>
        private IExtension __pbn__extensionData;
        /// <summary>
        /// Null means the field is absent: the getter then yields 0, and ShouldSerialize reports
        /// false so nothing is written.
        /// </summary>
        private uint? __pbn__Uint32FilledQtyDelta;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, Name=@"price_step", IsRequired = true)]
        public int PriceStep {get; set;}
        [ProtoMember(2, Name=@"uint32_filled_qty_delta")]
        [global::System.Obsolete]
        public uint Uint32FilledQtyDelta
        {
            get => __pbn__Uint32FilledQtyDelta.GetValueOrDefault();
            set => __pbn__Uint32FilledQtyDelta = value;
        }
        /// <summary>
        /// protobuf-net checks this method before writing: after setting the value to 0, HasValue
        /// is true and the zero is still sent.
        /// </summary>
        public bool ShouldSerializeUint32FilledQtyDelta() => __pbn__Uint32FilledQtyDelta.HasValue;
        /// <summary>
        /// Clears presence, so the field is omitted again on the next write.
        /// </summary>
        public void ResetUint32FilledQtyDelta() => __pbn__Uint32FilledQtyDelta = null;
        
        [ProtoMember(3, Name=@"filled_qty_delta")]
        public Quarevia.Decimal FilledQtyDelta {get; set;}
    }

    [ProtoContract]
    public class PrimaryOrdersSniper: IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Typed as uint, so any number is accepted here, not only the three values the nested enum
        /// names.
        /// </summary>
        [ProtoMember(1, IsRequired = true)]
        public uint leg_duration {get;set;}
        
        [ProtoContract]
        public enum LegDuration
        {
            [ProtoEnum(Name=@"LEG_DURATION_DAY")]
            LegDurationDay = 1,
            [ProtoEnum(Name=@"LEG_DURATION_FAK")]
            LegDurationFak = 2,
            [ProtoEnum(Name=@"LEG_DURATION_FOK")]
            LegDurationFok = 3
        }
    }      

    [ProtoContract]
    public class SecondaryOrdersLimit: IExtensible
    {
        private IExtension __pbn__extensionData;
        /// <summary>
        /// Same presence pattern as the filled-quantity delta: null means unset, and a stored 0.0
        /// is still written.
        /// </summary>
        private double? __pbn__InitialOffset;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, Name=@"initial_offset")]
        public double InitialOffset
        {
            get => __pbn__InitialOffset.GetValueOrDefault();
            set => __pbn__InitialOffset = value;
        }
        public bool ShouldSerializeInitialOffset() => __pbn__InitialOffset.HasValue;
        public void ResetInitialOffset() => __pbn__InitialOffset = null;
    }

    [ProtoContract]
    public class SecondaryOrdersMarket: IExtensible
    {
        /// <summary>
        /// No declared fields, so everything received for this message lands in the extension data.
        /// </summary>
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }
}
