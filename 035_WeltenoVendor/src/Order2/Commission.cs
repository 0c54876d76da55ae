/*
 * Protobuf-net message pairing a required currency string (field 1) with a required double amount
 * (field 2); unrecognised fields are kept in the extension object.
 */
using ProtoBuf;
using ProtoBuf.Meta;

namespace Order2
{
    [ProtoContract()]
    public class Commission : IExtensible
    {
        [ProtoMember(1, IsRequired = true, Name=@"commission_currency")]
        public string CommissionCurrency { get; set; }

        [ProtoMember(2, IsRequired = true)]
        public double commission { get; set; }
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
    }
}
