/*
 * Protobuf-net contracts for the connection-level messages: application and account authentication
 * requests and responses, an error response, disconnect and token-invalidation events, and a
 * version request. Every message puts its payload type in field 1, backed by a nullable field, so
 * an unset value reads back as the message's own type and is left out on writing. Optional scalars
 * follow the same nullable pattern with ShouldSerialize and Reset methods, while IsRequired fields
 * are plain auto-properties. Each class keeps an extension store so unknown fields survive a read
 * and write.
 */
namespace miriNex.ProtoFiles
{
    /// <summary>
    /// Application-level login request carrying the client id and secret, both required.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAApplicationAuthReq : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds fields the contract does not declare, created on demand through
        /// GetExtensionObject.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        /// <summary>
        /// Implemented explicitly, so it is reachable only through the IExtensible interface; the
        /// library helper works on the ref field so a store it creates is kept for later calls.
        /// </summary>
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        /// <summary>
        /// The DefaultValue matches the getter fallback, so a message built without setting
        /// payloadType still reports ProtoOaApplicationAuthReq.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaApplicationAuthReq)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaApplicationAuthReq;
            set => __pbn__payloadType = value;
        }
        /// <summary>
        /// protobuf-net calls ShouldSerializepayloadType to decide whether to write field 1; it is
        /// true only after an explicit set, even if the set value equals the default, and Reset
        /// returns the field to unset.
        /// </summary>
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        /// <summary>
        /// IsRequired makes the serializer write the field even when it holds a default value.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true)]
        public string clientId { get; set; }
        [global::ProtoBuf.ProtoMember(3, IsRequired = true)]
        public string clientSecret { get; set; }
    }

    /// <summary>
    /// Application login response; beyond the payload type it declares no fields.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAApplicationAuthRes : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaApplicationAuthRes)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaApplicationAuthRes;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

    }

    /// <summary>
    /// Account login request pairing a trader account id with an access token, both required.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAAccountAuthReq : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaAccountAuthReq)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaAccountAuthReq;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        [global::ProtoBuf.ProtoMember(2, IsRequired = true)]
        public long ctidTraderAccountId { get; set; }
        [global::ProtoBuf.ProtoMember(3, IsRequired = true)]
        public string accessToken { get; set; }
    }

    /// <summary>
    /// Account login response carrying only the required trader account id.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAAccountAuthRes : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaAccountAuthRes)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaAccountAuthRes;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        [global::ProtoBuf.ProtoMember(2, IsRequired = true)]
        public long ctidTraderAccountId { get; set; }
    }

    /// <summary>
    /// Error response in which only errorCode is required; the account id, description, maintenance
    /// end timestamp and retryAfter are optional and each can be told apart from an explicit zero
    /// or empty value.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAErrorRes : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaErrorRes)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaErrorRes;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        [global::ProtoBuf.ProtoMember(2)]
        public long ctidTraderAccountId
        {
            // Reads 0 when unset; ShouldSerializectidTraderAccountId separates an unset id, which
            // is omitted, from an explicit 0, which is written.
            get => __pbn__ctidTraderAccountId ?? default;
            set => __pbn__ctidTraderAccountId = value;
        }
        public bool ShouldSerializectidTraderAccountId() => __pbn__ctidTraderAccountId != null;
        public void ResetctidTraderAccountId() => __pbn__ctidTraderAccountId = null;
        private long? __pbn__ctidTraderAccountId;

        [global::ProtoBuf.ProtoMember(3, IsRequired = true)]
        public string errorCode { get; set; }

        /// <summary>
        /// Name keeps the schema name lowercase while the C# property is Description; the binary
        /// wire format uses only field number 4.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"description")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Description
        {
            // Setting null is the same as Reset: the getter returns empty text and the field is
            // not written.
            get => __pbn__Description ?? "";
            set => __pbn__Description = value;
        }
        public bool ShouldSerializeDescription() => __pbn__Description != null;
        public void ResetDescription() => __pbn__Description = null;
        private string __pbn__Description;

        [global::ProtoBuf.ProtoMember(5)]
        public long maintenanceEndTimestamp
        {
            get => __pbn__maintenanceEndTimestamp ?? default;
            set => __pbn__maintenanceEndTimestamp = value;
        }
        public bool ShouldSerializemaintenanceEndTimestamp() => __pbn__maintenanceEndTimestamp != null;
        public void ResetmaintenanceEndTimestamp() => __pbn__maintenanceEndTimestamp = null;
        private long? __pbn__maintenanceEndTimestamp;

        [global::ProtoBuf.ProtoMember(6)]
        public ulong retryAfter
        {
            get => __pbn__retryAfter ?? default;
            set => __pbn__retryAfter = value;
        }
        public bool ShouldSerializeretryAfter() => __pbn__retryAfter != null;
        public void ResetretryAfter() => __pbn__retryAfter = null;
        private ulong? __pbn__retryAfter;

    }

    /// <summary>
    /// Event with an optional reason text; an unset or null reason reads as an empty string and is
    /// not written.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAClientDisconnectEvent : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaClientDisconnectEvent)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaClientDisconnectEvent;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        [global::ProtoBuf.ProtoMember(2, Name = @"reason")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Reason
        {
            get => __pbn__Reason ?? "";
            set => __pbn__Reason = value;
        }
        public bool ShouldSerializeReason() => __pbn__Reason != null;
        public void ResetReason() => __pbn__Reason = null;
        private string __pbn__Reason;

    }

    /// <summary>
    /// Event listing the affected trader account ids together with an optional reason.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAAccountsTokenInvalidatedEvent : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaAccountsTokenInvalidatedEvent)]
        public ProtoOAPayloadType payloadType
        {
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaAccountsTokenInvalidatedEvent;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

        [global::ProtoBuf.ProtoMember(2)]
        public long[] ctidTraderAccountIds { get; set; }

        /// <summary>
        /// Field 3 here, while the disconnect event puts its reason in field 2.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"reason")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Reason
        {
            get => __pbn__Reason ?? "";
            set => __pbn__Reason = value;
        }
        public bool ShouldSerializeReason() => __pbn__Reason != null;
        public void ResetReason() => __pbn__Reason = null;
        private string __pbn__Reason;

    }

    /// <summary>
    /// Version request holding only its payload type.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class ProtoOAVersionReq : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing) => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        
        [global::ProtoBuf.ProtoMember(1), global::System.ComponentModel.DefaultValue(ProtoOAPayloadType.ProtoOaVersionReq)]
        public ProtoOAPayloadType payloadType
        {
            // Without a set, payloadType reads ProtoOaVersionReq and field 1 is omitted, so the
            // message can serialize to no bytes.
            get => __pbn__payloadType ?? ProtoOAPayloadType.ProtoOaVersionReq;
            set => __pbn__payloadType = value;
        }
        public bool ShouldSerializepayloadType() => __pbn__payloadType != null;
        public void ResetpayloadType() => __pbn__payloadType = null;
        private ProtoOAPayloadType? __pbn__payloadType;

    }

}
