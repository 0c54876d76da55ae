/*
 * Protobuf message naming the algo strategies to look up, as a repeated list of strings.
 */
using ProtoBuf;
using System.Collections.Generic;

#nullable disable
namespace Strategy2
{
    [ProtoContract]
    public class AlgoStrategyDefinitionRequest :
      global::ProtoBuf.IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
        {
            return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
        }

        /// <summary>
        /// Created with the object and get-only, so it is never null; leave it empty to send no
        /// names.
        /// </summary>
        [ProtoMember(1, Name = "algo_strategies")]
        public List<string> AlgoStrategies { get; } = new List<string>();
    }
}
