/*
 * Describes one trendbar as a protobuf-net message. Volume is always written; every other field is
 * optional and held in a nullable backing value that ShouldSerialize checks before writing. Period
 * falls back to M1 and the price fields and timestamp fall back to 0, so an unset field and an
 * explicit default read the same. Tags start at 3, so any tag 1 or 2 data is kept in the extension
 * store.
 */
using System.ComponentModel;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOATrendbar : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(3, IsRequired = true, Name = @"volume")]
        public long Volume { get; set; }

        private ProtoOATrendbarPeriod? __pbn__Period;

        [ProtoMember(4, IsRequired = false, Name = @"period")]
        [DefaultValue(ProtoOATrendbarPeriod.M1)]
        public ProtoOATrendbarPeriod Period
        {
            get { return __pbn__Period ?? ProtoOATrendbarPeriod.M1; }
            set { __pbn__Period = value; }
        }

        public bool ShouldSerializePeriod() => __pbn__Period != null;

        public void ResetPeriod() => __pbn__Period = null;

        private long? __pbn__Low;

        [ProtoMember(5, IsRequired = false, Name = @"low")]
        public long Low
        {
            get { return __pbn__Low ?? default(long); }
            set { __pbn__Low = value; }
        }

        public bool ShouldSerializeLow() => __pbn__Low != null;

        public void ResetLow() => __pbn__Low = null;

        private ulong? __pbn__deltaOpen;

        /// <summary>
        /// Unsigned, unlike Low, so it cannot hold a negative value; an unset delta reads as 0.
        /// </summary>
        [ProtoMember(6, IsRequired = false, Name = @"deltaOpen")]
        public ulong deltaOpen
        {
            get { return __pbn__deltaOpen ?? default(ulong); }
            set { __pbn__deltaOpen = value; }
        }

        public bool ShouldSerializedeltaOpen() => __pbn__deltaOpen != null;

        public void ResetdeltaOpen() => __pbn__deltaOpen = null;
        private ulong? __pbn__deltaClose;

        [ProtoMember(7, IsRequired = false, Name = @"deltaClose")]
        public ulong deltaClose
        {
            get { return __pbn__deltaClose ?? default(ulong); }
            set { __pbn__deltaClose = value; }
        }

        public bool ShouldSerializedeltaClose() => __pbn__deltaClose != null;

        public void ResetdeltaClose() => __pbn__deltaClose = null;

        private ulong? __pbn__deltaHigh;

        [ProtoMember(8, IsRequired = false, Name = @"deltaHigh")]
        public ulong deltaHigh
        {
            get { return __pbn__deltaHigh ?? default(ulong); }
            set { __pbn__deltaHigh = value; }
        }

        public bool ShouldSerializedeltaHigh() => __pbn__deltaHigh != null;

        public void ResetdeltaHigh() => __pbn__deltaHigh = null;

        private uint? __pbn__utcTimestampInMinutes;

        /// <summary>
        /// A uint count of minutes that reads as 0 when absent, so use
        /// ShouldSerializeutcTimestampInMinutes to detect a missing time.
        /// </summary>
        [ProtoMember(9, IsRequired = false, Name = @"utcTimestampInMinutes")]
        public uint utcTimestampInMinutes
        {
            get { return __pbn__utcTimestampInMinutes ?? default(uint); }
            set { __pbn__utcTimestampInMinutes = value; }
        }

        public bool ShouldSerializeutcTimestampInMinutes() => __pbn__utcTimestampInMinutes != null;

        public void ResetutcTimestampInMinutes() => __pbn__utcTimestampInMinutes = null;
    }
}
