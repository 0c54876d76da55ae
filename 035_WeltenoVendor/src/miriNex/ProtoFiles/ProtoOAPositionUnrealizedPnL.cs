/*
 * Carries gross and net unrealized profit or loss for one position id. All three are required, so
 * protobuf-net writes them even when zero, and no scaling is applied in this class.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOAPositionUnrealizedPnL : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, IsRequired = true)]
        public long positionId { get; set; }

        [ProtoMember(2, IsRequired = true)]
        public long grossUnrealizedPnL { get; set; }

        [ProtoMember(3, IsRequired = true)]
        public long netUnrealizedPnL { get; set; }
    }
}
