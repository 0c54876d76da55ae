/*
 * Carries a list of unsigned limit values as repeated protobuf field 1; a null or empty array
 * writes nothing, and unknown received fields are kept in extension data.
 */
using ProtoBuf;

namespace ApiLimit2
{
    [global::ProtoBuf.ProtoContract()]
    public class ApiLimitRequest : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;

        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
          => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMemberAttribute(1, IsRequired = false, Name = @"limits")]
        public uint[] Limits { get; set; }
    }
}
