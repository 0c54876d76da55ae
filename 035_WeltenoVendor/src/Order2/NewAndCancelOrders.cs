/*
 * Declares protobuf-net message contracts for submitting an order, cancelling one order, and
 * cancelling every order matched by a set of per-account filters. Each class keeps fields it does
 * not map in an extension object, so data from senders using a wider schema is not dropped on a
 * read-write round trip. Optional scalars live in nullable backing fields: getters fall back to a
 * default, ShouldSerialize methods let the serializer write a field only once it has been
 * assigned, and Reset methods return it to absent. CancelAllOrders nests a list of
 * AccountOrderFilter messages, and NewOrder wraps an Order message.
 */
#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace Order2
{

    [global::ProtoBuf.ProtoContract()]
    public class NewOrder : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds wire fields not mapped by this contract; the helper below creates it only when
        /// createIfMissing is true.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"order")]
        public Order Order { get; set; }

        /// <summary>
        /// Null means the field was never set, which ShouldSerializeSuspend uses to tell an unset
        /// value from an explicit false.
        /// </summary>
        private bool? __pbn__Suspend;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"suspend")]
        public bool Suspend
        {
            // An absent suspend field reads as false.
            get => __pbn__Suspend ?? default;
            set => __pbn__Suspend = value;
        }
        public bool ShouldSerializeSuspend() => __pbn__Suspend != null;
        public void ResetSuspend() => __pbn__Suspend = null;

    }

    [global::ProtoBuf.ProtoContract()]
    public class CancelOrder : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"order_id")]
        public string OrderId { get; set; }

        /// <summary>
        /// ZigZag keeps small negative ids short on the wire, for example -1 encodes as 1 and 1 as
        /// 2.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

        [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = @"orig_cl_order_id")]
        public string OrigClOrderId { get; set; }

        [global::ProtoBuf.ProtoMember(4, IsRequired = true, Name = @"cl_order_id")]
        public string ClOrderId { get; set; }

        /// <summary>
        /// This numeric time (field 5) and the Timestamp in field 6 are separate fields; nothing
        /// here keeps them consistent, so a reader may see either, both or neither.
        /// </summary>
        private long? __pbn__WhenUtcTime;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"when_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long WhenUtcTime
        {
            get => __pbn__WhenUtcTime ?? default;
            set => __pbn__WhenUtcTime = value;
        }
        public bool ShouldSerializeWhenUtcTime() => __pbn__WhenUtcTime != null;
        public void ResetWhenUtcTime() => __pbn__WhenUtcTime = null;

        /// <summary>
        /// WellKnown writes the value as a google.protobuf.Timestamp; leaving it null keeps field 6
        /// off the wire.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? WhenUtcTimestamp { get; set; }

        /// <summary>
        /// Getter-only and created empty, so it is never null; deserialization adds the repeated
        /// field 7 entries to this instance.
        /// </summary>
        [global::ProtoBuf.ProtoMember(7, Name = @"extra_attributes")]
        public global::System.Collections.Generic.List<global::Shared1.NamedValue> ExtraAttributes { get; } = new global::System.Collections.Generic.List<global::Shared1.NamedValue>();

    }

    [global::ProtoBuf.ProtoContract()]
    public class AccountOrderFilter : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        public int AccountId { get; set; }

        /// <summary>
        /// The getter and DefaultValue both treat an absent field as true, so only an explicitly
        /// assigned value, including false, is written.
        /// </summary>
        private bool? __pbn__Mine;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"mine")]
        [global::System.ComponentModel.DefaultValue(true)]
        public bool Mine
        {
            // Unset reads as true, unlike the other flags in this class, which read as false.
            get => __pbn__Mine ?? true;
            set => __pbn__Mine = value;
        }
        public bool ShouldSerializeMine() => __pbn__Mine != null;
        public void ResetMine() => __pbn__Mine = null;

        private bool? __pbn__Suspended;
        [global::ProtoBuf.ProtoMember(3, IsRequired = false, Name = @"suspended")]
        [global::System.ComponentModel.DefaultValue(false)]
        public bool Suspended
        {
            get => __pbn__Suspended ?? default;
            set => __pbn__Suspended = value;
        }
        public bool ShouldSerializeSuspended() => __pbn__Suspended != null;
        public void ResetSuspended() => __pbn__Suspended = null;

        /// <summary>
        /// Unset reads as 0; ShouldSerializeSide still tells an explicit 0 apart from absent.
        /// </summary>
        private uint? __pbn__Side;
        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"side")]
        public uint Side
        {
            get => __pbn__Side ?? default;
            set => __pbn__Side = value;
        }
        public bool ShouldSerializeSide() => __pbn__Side != null;
        public void ResetSide() => __pbn__Side = null;

        /// <summary>
        /// Same pattern as Side: 0 when unset, written only when assigned.
        /// </summary>
        private uint? __pbn__ContractId;
        [global::ProtoBuf.ProtoMember(5, IsRequired = false, Name = @"contract_id")]
        public uint ContractId
        {
            get => __pbn__ContractId ?? default;
            set => __pbn__ContractId = value;
        }
        public bool ShouldSerializeContractId() => __pbn__ContractId != null;
        public void ResetContractId() => __pbn__ContractId = null;

        /// <summary>
        /// Absent reads as false and matches DefaultValue(false).
        /// </summary>
        private bool? __pbn__CurrentDayOnly;
        [global::ProtoBuf.ProtoMember(6, IsRequired = false, Name = @"current_day_only")]
        [global::System.ComponentModel.DefaultValue(false)]
        public bool CurrentDayOnly
        {
            get => __pbn__CurrentDayOnly ?? default;
            set => __pbn__CurrentDayOnly = value;
        }
        public bool ShouldSerializeCurrentDayOnly() => __pbn__CurrentDayOnly != null;
        public void ResetCurrentDayOnly() => __pbn__CurrentDayOnly = null;

    }

    [global::ProtoBuf.ProtoContract()]
    public class CancelAllOrders : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private long? __pbn__WhenUtcTime;
        /// <summary>
        /// Occupies field 1 while the Timestamp below takes field 4; wire field numbers, not the
        /// order of declarations, decide the encoding.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, IsRequired = false, Name = @"when_utc_time", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
        [global::System.Obsolete]
        public long WhenUtcTime
        {
            get => __pbn__WhenUtcTime ?? default;
            set => __pbn__WhenUtcTime = value;
        }
        public bool ShouldSerializeWhenUtcTime() => __pbn__WhenUtcTime != null;
        public void ResetWhenUtcTime() => __pbn__WhenUtcTime = null;

        [global::ProtoBuf.ProtoMember(4, IsRequired = false, Name = @"when_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
        public global::System.DateTime? WhenUtcTimestamp { get; set; }

        /// <summary>
        /// Null marks the field as absent, and assigning null through the setter has the same
        /// effect as ResetClOrderId.
        /// </summary>
        private string __pbn__ClOrderId;
        [global::ProtoBuf.ProtoMember(2, IsRequired = false, Name = @"cl_order_id")]
        [global::System.ComponentModel.DefaultValue("")]
        public string ClOrderId
        {
            // Unset reads as an empty string, so callers never get null from the getter.
            get => __pbn__ClOrderId ?? "";
            set => __pbn__ClOrderId = value;
        }
        public bool ShouldSerializeClOrderId() => __pbn__ClOrderId != null;
        public void ResetClOrderId() => __pbn__ClOrderId = null;

        /// <summary>
        /// Starts empty and cannot be replaced, only filled; each entry is encoded as a nested
        /// AccountOrderFilter message in field 3.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"account_order_filters")]
        public global::System.Collections.Generic.List<AccountOrderFilter> AccountOrderFilters { get; } = new global::System.Collections.Generic.List<AccountOrderFilter>();

    }

}

#pragma warning restore CS1591, CS0612, CS3021, IDE1006
