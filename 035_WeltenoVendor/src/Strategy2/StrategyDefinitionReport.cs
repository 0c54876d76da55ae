/*
 * Protobuf message wrapping a single required ContractMetadata, with unknown fields kept in the
 * extension store.
 */
using Metadata2;
using ProtoBuf;

#nullable disable
namespace Strategy2
{
    [ProtoContract]
    public class StrategyDefinitionReport :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Marked required and given no ShouldSerialize or Reset pair, so it has no presence
        /// tracking and the caller must assign it.
        /// </summary>
        [ProtoMember(1, Name = "contract_metadata", IsRequired = true)]
        public ContractMetadata ContractMetadata { get; set; }
    }
}
