/*
 * Protobuf-net message for a compound order: a required type code and client compound id, a
 * repeated list of entries that can nest further structures, and three optional ZigZag-encoded
 * offsets. Each offset has a nullable backing field so that unset stays distinct from zero, and
 * protobuf-net uses the ShouldSerialize methods to skip unset offsets.
 */
using System;
using System.Collections.Generic;
using ProtoBuf;
using ProtoBuf.Meta;

namespace Order2
{
    [ProtoContract()]
    public class CompoundOrderStructure : IExtensible
    {
        [ProtoMember(1, IsRequired = true, Name=@"type")]
        public uint Type { get; set; }

        [ProtoMember(2, IsRequired = true, Name=@"cl_compound_id")]
        public string ClCompoundId { get; set; }

        /// <summary>
        /// The property only has a getter over this pre-built list, so protobuf-net adds decoded
        /// entries into it; the list is never null, and an empty list writes nothing.
        /// </summary>
        private readonly List<Order2.CompoundOrderStructureEntry> _compound_order_entries = new List<Order2.CompoundOrderStructureEntry>();
        [ProtoMember(3, Name=@"compound_order_entries")]
        public List<Order2.CompoundOrderStructureEntry> CompoundOrderEntries => _compound_order_entries;

        private int? __pbn__ProfitOffset;
        /// <summary>
        /// ZigZag keeps small negative numbers short: -1 is written as 1 and 1 as 2, instead of the
        /// ten bytes a plain negative int32 varint takes.
        /// </summary>
        [ProtoMember(4, Name = @"profit_offset", DataFormat = ProtoBuf.DataFormat.ZigZag)]
        public int ProfitOffset
        {
            // An unset offset reads as 0 but is not serialized; assigning 0 explicitly marks it
            // present, and Reset clears it again.
            get => __pbn__ProfitOffset ?? default;
            set => __pbn__ProfitOffset = value;
        }
        public bool ShouldSerializeProfitOffset() => __pbn__ProfitOffset != null;
        public void ResetProfitOffset() => __pbn__ProfitOffset = null;

        private int? __pbn__LossOffset;
        [ProtoMember(5, Name = @"loss_offset", DataFormat = ProtoBuf.DataFormat.ZigZag)]
        public int LossOffset
        {
            get => __pbn__LossOffset ?? default;
            set => __pbn__LossOffset = value;
        }
        public bool ShouldSerializeLossOffset() => __pbn__LossOffset != null;
        public void ResetLossOffset() => __pbn__LossOffset = null;

        private int? __pbn__StopLimitOffset;
        [ProtoMember(6, Name = @"stop_limit_offset", DataFormat = ProtoBuf.DataFormat.ZigZag)]
        public int StopLimitOffset
        {
            get => __pbn__StopLimitOffset ?? default;
            set => __pbn__StopLimitOffset = value;
        }
        public bool ShouldSerializeStopLimitOffset() => __pbn__StopLimitOffset != null;
        public void ResetStopLimitOffset() => __pbn__StopLimitOffset = null;

        private IExtension __pbn__extensionData;
        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }
}
