/*
 * Wraps one required user id as a protobuf-net message; IsRequired makes userId be written even
 * when it is 0.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOACtidProfile : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, IsRequired = true)]
        public long userId { get; set; }
    }
}
