/*
 * Describes one margin call setting as a protobuf-net message. The type and threshold are always
 * written; the last update time is optional.
 */
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOAMarginCall : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);


        /// <summary>
        /// Starts as MarginLevelThreshold1 so a fresh object carries a type; being required, it is
        /// written even if left at that value.
        /// </summary>
        [ProtoMember(1, IsRequired = true)]
        public ProtoOANotificationType marginCallType { get; set; } = ProtoOANotificationType.MarginLevelThreshold1;

        [ProtoMember(2, IsRequired = true)]
        public double marginLevelThreshold { get; set; }

        private long? __pbn__utcLastUpdateTimestamp;

        [ProtoMember(3, IsRequired = false)]
        public long utcLastUpdateTimestamp
        {
            // Reads as 0 when absent.
            get { return __pbn__utcLastUpdateTimestamp ?? default(long); }
            set { __pbn__utcLastUpdateTimestamp = value; }
        }

        public bool ShouldSerializeutcLastUpdateTimestamp() => __pbn__utcLastUpdateTimestamp != null;

        public void ResetutcLastUpdateTimestamp() => __pbn__utcLastUpdateTimestamp = null;
    }
}
