/*
 * Holds one asset class record for protobuf-net. Each optional field keeps a nullable backing
 * value so that absence can be told apart from zero or empty. Getters turn absence into a default,
 * and the ShouldSerialize and Reset pairs let the serializer write only fields that were set.
 */
using System.ComponentModel;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOAAssetClass : IExtensible
    {
        /// <summary>
        /// Holds fields the contract does not declare, so they survive a read-then-write round
        /// trip.
        /// </summary>
        private IExtension __pbn__extensionData;
        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private long? __pbn__Id;

        [ProtoMember(1, IsRequired = false, Name = @"id")]        
        public long Id
        {
            // An unset Id reads as 0, but setting Id to 0 still marks it present, so
            // ShouldSerializeId returns true.
            get { return __pbn__Id ?? default(long); }
            set { __pbn__Id = value; }
        }

        public bool ShouldSerializeId() => __pbn__Id != null;

        public void ResetId() => __pbn__Id = null;

        private string __pbn__Name;

        [ProtoMember(2, IsRequired = false, Name = @"name")]
        [DefaultValue("")]
        public string Name
        {
            get { return __pbn__Name ?? ""; }
            set { __pbn__Name = value; }
        }

        public bool ShouldSerializeName() => __pbn__Name != null;
        
        public void ResetName() => __pbn__Name = null;

        private double? __pbn__sortingNumber;

        [ProtoMember(3, IsRequired = false, Name = @"sortingNumber")]
        public double sortingNumber
        {
            get { return __pbn__sortingNumber ?? default(double); }
            set { __pbn__sortingNumber = value; }
        }

        public bool ShouldSerializesortingNumber() => __pbn__sortingNumber != null;

        public void ResetsortingNumber() => __pbn__sortingNumber = null;
    }
}
