/*
 * Describes one holiday as a protobuf-net message. Id, name, time zone, date and the recurring
 * flag are required and always written. Description and the start and end seconds are optional and
 * tracked through nullable backing fields. Absent optional fields read as an empty string or 0, so
 * the ShouldSerialize methods are the only way to tell an unset bound from a bound of 0.
 */
using System.ComponentModel;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOAHoliday : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [ProtoMember(1, IsRequired = true)]
        public long holidayId { get; set; }

        /// <summary>
        /// Unlike Description, Name has no fallback, so a message built without setting it holds
        /// null here.
        /// </summary>
        [ProtoMember(2, IsRequired = true, Name = @"name")]
        public string Name { get; set; }

        private string __pbn__Description;

        [ProtoMember(3, IsRequired = false, Name = @"description")]
        [DefaultValue("")]
        public string Description
        {
            get { return __pbn__Description ?? ""; }
            set { __pbn__Description = value; }
        }

        public bool ShouldSerializeDescription() => __pbn__Description != null;

        public void ResetDescription() => __pbn__Description = null;

        [ProtoMember(4, IsRequired = true)]
        public string scheduleTimeZone { get; set; }

        [ProtoMember(5, IsRequired = true)]
        public long holidayDate { get; set; }

        [ProtoMember(6, IsRequired = true)]
        public bool isRecurring { get; set; }

        private int? __pbn__startSecond;

        [ProtoMember(7, IsRequired = false)]
        public int startSecond
        {
            // An unset start reads as 0, the same as an explicit start of 0.
            get { return __pbn__startSecond ?? default(int); }
            set { __pbn__startSecond = value; }
        }

        public bool ShouldSerializestartSecond() => __pbn__startSecond != null;

        public void ResetstartSecond() => __pbn__startSecond = null;

        private int? __pbn__endSecond;

        [ProtoMember(8, IsRequired = false)]
        public int endSecond
        {
            get { return __pbn__endSecond ?? default(int); }
            set { __pbn__endSecond = value; }
        }

        public bool ShouldSerializeendSecond() => __pbn__endSecond != null;

        public void ResetendSecond() => __pbn__endSecond = null;
    }
}
