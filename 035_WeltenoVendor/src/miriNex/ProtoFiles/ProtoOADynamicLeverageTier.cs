/*
 * Holds one leverage tier, a volume and its leverage, both required so protobuf-net writes them
 * even when zero.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOADynamicLeverageTier : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, IsRequired = true, Name = @"volume")]
        public long Volume { get; set; }

        [ProtoMember(2, IsRequired = true, Name = @"leverage")]
        public int Leverage { get; set; }
    }
}
