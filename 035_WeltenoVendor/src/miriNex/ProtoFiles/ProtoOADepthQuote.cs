/*
 * Carries one order-book depth entry as a protobuf-net message. Id and size are always written,
 * while Bid and Ask are each tracked as present or absent through a nullable backing field.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOADepthQuote : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Tag 2 is not declared, so incoming tag-2 data lands in the extension store instead of a
        /// property.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"id")]
        public ulong Id { get; set; }

        [ProtoMember(3, IsRequired = true, Name = @"size")]
        public ulong Size { get; set; }

        private ulong? __pbn__Bid;

        [ProtoMember(4, IsRequired = false, Name = @"bid")]
        public ulong Bid {
            // Absent reads as 0, so check ShouldSerializeBid to learn whether a bid was sent.
            get { return __pbn__Bid ?? default(ulong); }
            set { __pbn__Bid = value; }
        }

        public bool ShouldSerializeBid() => __pbn__Bid != null;

        public void ResetBid() => __pbn__Bid = null;
        
        private ulong? __pbn__Ask;

        [ProtoMember(5, IsRequired = false, Name = @"ask")]
        public ulong Ask {
            get { return __pbn__Ask ?? default(ulong); }
            set { __pbn__Ask = value; }
        }

        public bool ShouldSerializeAsk() => __pbn__Ask != null;

        public void ResetAsk() => __pbn__Ask = null;
    }
}
