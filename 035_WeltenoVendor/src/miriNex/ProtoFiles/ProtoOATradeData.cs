#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace miriNex.ProtoFiles
{

    /// <summary>
    /// Trade details nested inside a position. Fields 1 to 3 are always written. The optional
    /// strings serialize only when assigned, including when assigned "".
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOATradeData : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, IsRequired = true)]
        public long symbolId { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"volume")]
        public long Volume { get; set; }

        /// <summary>
        /// Initialised to Buy, so an instance that is never assigned a side is encoded as a buy.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, IsRequired = true)]
        public ProtoOATradeSide tradeSide { get; set; } = ProtoOATradeSide.Buy;

        private long? __pbn__openTimestamp;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false)]
        public long openTimestamp
        {
            get => __pbn__openTimestamp ?? default(long);
            set => __pbn__openTimestamp = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="openTimestamp"/> should be serialized.</summary>
        public bool ShouldSerializeopenTimestamp() => __pbn__openTimestamp != null;
        /// <summary>Resets the value of <see cref="openTimestamp"/> to the default value.</summary>
        public void ResetopenTimestamp() => __pbn__openTimestamp = default;

        /// <summary>
        /// Unlike the numeric fields, reset here sets null explicitly. The effect is the same: the
        /// field is omitted and reads back as "".
        /// </summary>
        private string __pbn__Label;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"label"), global::System.ComponentModel.DefaultValue("")]
        public string Label
        {
            get => __pbn__Label ?? "";
            set => __pbn__Label = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="Label"/> should be serialized.</summary>
        public bool ShouldSerializeLabel() => __pbn__Label != null;
        /// <summary>Resets the value of <see cref="Label"/> to the default value.</summary>
        public void ResetLabel() => __pbn__Label = null;

        private bool? __pbn__guaranteedStopLoss;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false)]
        public bool guaranteedStopLoss
        {
            get => __pbn__guaranteedStopLoss ?? default(bool);
            set => __pbn__guaranteedStopLoss = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="guaranteedStopLoss"/> should be serialized.</summary>
        public bool ShouldSerializeguaranteedStopLoss() => __pbn__guaranteedStopLoss != null;
        /// <summary>Resets the value of <see cref="guaranteedStopLoss"/> to the default value.</summary>
        public void ResetguaranteedStopLoss() => __pbn__guaranteedStopLoss = default;

        private string __pbn__Comment;
        [global::ProtoBuf.ProtoMember(7, IsRequired = false, Name = @"comment"), global::System.ComponentModel.DefaultValue("")]
        public string Comment
        {
            get => __pbn__Comment ?? "";
            set => __pbn__Comment = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="Comment"/> should be serialized.</summary>
        public bool ShouldSerializeComment() => __pbn__Comment != null;
        /// <summary>Resets the value of <see cref="Comment"/> to the default value.</summary>
        public void ResetComment() => __pbn__Comment = null;

        private string __pbn__measurementUnits;
        [global::ProtoBuf.ProtoMember(8, IsRequired = false), global::System.ComponentModel.DefaultValue("")]
        public string measurementUnits
        {
            get => __pbn__measurementUnits ?? "";
            set => __pbn__measurementUnits = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="measurementUnits"/> should be serialized.</summary>
        public bool ShouldSerializemeasurementUnits() => __pbn__measurementUnits != null;
        /// <summary>Resets the value of <see cref="measurementUnits"/> to the default value.</summary>
        public void ResetmeasurementUnits() => __pbn__measurementUnits = null;

        /// <summary>
        /// Unsigned, unlike openTimestamp, which is signed. Convert explicitly when comparing the
        /// two. When unset it reads as 0, so an open trade shows 0 unless
        /// ShouldSerializecloseTimestamp is checked.
        /// </summary>
        private ulong? __pbn__closeTimestamp;
        /// <summary>&lt;summary&gt;The time when the position is closed&lt;/summary&gt;</summary>
        [global::ProtoBuf.ProtoMember(9, IsRequired = false)]
        public ulong closeTimestamp
        {
            get => __pbn__closeTimestamp ?? default(ulong);
            set => __pbn__closeTimestamp = value;
        }
        /// <summary>Gets a value indicating whether the value of <see cref="closeTimestamp"/> should be serialized.</summary>
        public bool ShouldSerializecloseTimestamp() => __pbn__closeTimestamp != null;
        /// <summary>Resets the value of <see cref="closeTimestamp"/> to the default value.</summary>
        public void ResetcloseTimestamp() => __pbn__closeTimestamp = default;

    }

}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006
