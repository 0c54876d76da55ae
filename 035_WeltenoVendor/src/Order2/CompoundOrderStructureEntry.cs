/*
 * Protobuf-net message for one entry of a compound order, holding an optional chain order id and
 * an optional nested CompoundOrderStructure, which makes the structure recursive.
 */
using System.ComponentModel;
using ProtoBuf;
using ProtoBuf.Meta;

namespace Order2
{
    [ProtoContract()]
    public class CompoundOrderStructureEntry : IExtensible
    {
        private string __pbn__ChainOrderId;
        [ProtoMember(1, Name = @"chain_order_id")]
        [DefaultValue("")]
        public string ChainOrderId
        {
            // An unset id reads as an empty string but is written only once assigned; assigning
            // null makes it unset again.
            get => __pbn__ChainOrderId ?? "";
            set => __pbn__ChainOrderId = value;
        }
        public bool ShouldSerializeChainOrderId() => __pbn__ChainOrderId != null;
        public void ResetChainOrderId() => __pbn__ChainOrderId = null;

        [ProtoMember(2, Name=@"compound_order_structure")]
        public Order2.CompoundOrderStructure CompoundOrderStructure { get; set; }

        private IExtension __pbn__extensionData;
        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }
}
