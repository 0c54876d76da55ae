/*
 * Protobuf message for one node of a strategy definition: an operation code plus optional leg and
 * nested strategy sub-messages. The operation is a raw uint whose values are named by the nested
 * NodeOperation enum.
 */
using ProtoBuf;

#nullable disable
namespace StrategyDefinition2
{
    [ProtoContract]
    public class StrategyNodeDefinition : global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;
        private uint? __pbn__node_operation;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// No Name is given, so protobuf-net uses the property name; unset reads as 0, which no
        /// NodeOperation member uses.
        /// </summary>
        [ProtoMember(2)]
        public uint node_operation
        {
            get => __pbn__node_operation ?? 0U;
            // The uint converts implicitly to uint?, so any assignment, 0 included, marks the
            // field present.
            set => __pbn__node_operation = value;
        }

        public bool ShouldSerializenode_operation() => __pbn__node_operation != null;

        public void Resetnode_operation() => __pbn__node_operation = null;

        [ProtoMember(3, IsRequired = false, Name = "leg", DataFormat = DataFormat.Default)]
        public LegDefinition Leg { get; set; }

        [ProtoMember(4, IsRequired = false, Name = "nested_strategy", DataFormat = DataFormat.Default)]
        public NestedStrategy NestedStrategy { get; set; }

        [ProtoContract(Name = "NodeOperation")]
        public enum NodeOperation
        {
            [ProtoEnum(Name = "NODE_OPERATION_SUM")]
            NodeOperationSum = 1,
            [ProtoEnum(Name = "NODE_OPERATION_MUL")]
            NodeOperationMul = 2,
            [ProtoEnum(Name = "NODE_OPERATION_DIV")]
            NodeOperationDiv = 3,
        }
    }
}
