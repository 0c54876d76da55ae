/*
 * Protobuf message holding a repeated list of algo strategy definitions.
 */
using ProtoBuf;
using StrategyDefinition2;
using System.Collections.Generic;

namespace Strategy2
{
    [ProtoContract]
    public class AlgoStrategyDefinitionReport :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Get-only and created up front, so it is never null; deserialization appends entries to
        /// it, and an empty list puts nothing on the wire.
        /// </summary>
        [ProtoMember(1, Name = "algo_strategy_definitions")]
        public List<AlgoStrategyDefinition> AlgoStrategyDefinitions { get; } = new List<AlgoStrategyDefinition>();
    }
}
