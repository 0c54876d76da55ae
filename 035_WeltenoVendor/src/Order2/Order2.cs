/*
 * Declares two protobuf-net message contracts: a reject carrying a request id, a code, optional
 * text and optional details, and an ack carrying a request id and an optional timestamp. Optional
 * scalars sit in nullable backing fields, so the ShouldSerialize methods report whether a value
 * was set and the Reset methods clear it back to unset.
 */
#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace Order2
{

    [global::ProtoBuf.ProtoContract()]
    public class OrderRequestReject : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// IsRequired makes both ids be written even when zero, unlike the optional fields below,
        /// which are skipped while unset.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"request_id")]
        public uint RequestId { get; set; }

        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"reject_code")]
        public uint RejectCode { get; set; }

        private string __pbn__TextMessage;
        [global::ProtoBuf.ProtoMember(3, Name = @"text_message")]
        [global::System.ComponentModel.DefaultValue("")]
        [global::System.Obsolete]
        public string TextMessage
        {
            // An unset text reads as an empty string but stays off the wire, because
            // ShouldSerializeTextMessage tests the null backing field.
            get => __pbn__TextMessage ?? "";
            set => __pbn__TextMessage = value;
        }
        public bool ShouldSerializeTextMessage() => __pbn__TextMessage != null;
        public void ResetTextMessage() => __pbn__TextMessage = null;

        [global::ProtoBuf.ProtoMember(4, Name = @"details")]
        public Shared1.Text Details { get; set; }

    }

    [global::ProtoBuf.ProtoContract()]
    public class OrderRequestAck : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private uint? __pbn__RequestId;
        [global::ProtoBuf.ProtoMember(1, Name = @"request_id")]
        public uint RequestId
        {
            // An absent id reads as 0, the same as a sent 0; only ShouldSerializeRequestId tells
            // the two apart.
            get => __pbn__RequestId ?? default(uint);
            set => __pbn__RequestId = value;
        }
        public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
        public void ResetRequestId() => __pbn__RequestId = null;

        /// <summary>
        /// WellKnown encodes the DateTime as a google.protobuf.Timestamp; a null When is not
        /// written.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"when", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? When { get; set; }

    }

}
#pragma warning restore CS1591, CS0612, CS3021, IDE1006
