/*
 * Holds a volume with its expected buy and sell margin, all three required so protobuf-net writes
 * them even at zero; unknown fields go to the extension store.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOAExpectedMargin : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, IsRequired = true, Name = @"volume")]
        public long Volume { get; set; }

        [ProtoMember(2, IsRequired = true, Name = @"buyMargin")]
        public long buyMargin { get; set; }

        [ProtoMember(3, IsRequired = true, Name = @"sellMargin")]
        public long sellMargin { get; set; }
    }
}
