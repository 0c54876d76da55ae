/*
 * Declares protobuf-net contracts for tail management configuration. The update message and two
 * report messages carry lists of per-hedge-balance-key and per-group configurations; a metadata
 * request carries an instance id, and the metadata reply carries two strings.
 * TailManagementConfiguration and GroupTailManagementConfiguration are the shared parts, each
 * pairing a key list with ConfigurationEntry values and a removed flag. Optional scalars use
 * nullable backing fields, so ShouldSerialize methods report presence and Reset methods return a
 * field to unset. Collections are created once and filled in place during deserialization.
 */
#pragma warning disable CS1591, CS0612, CS3021, IDE1006
namespace Otc1
{

    [global::ProtoBuf.ProtoContract()]
    public class UpdateTailManagementConfiguration : global::ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds wire fields that match no member of this class, so they can be written back on
        /// re-serialization; GetExtensionObject creates the holder only when createIfMissing is
        /// true. Every class here repeats this pattern.
        /// </summary>
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private uint? __pbn__OtcInstanceId;
        [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
        public uint OtcInstanceId
        {
            // An unset id reads as 0, the same as an explicit 0; only ShouldSerializeOtcInstanceId
            // tells them apart, and an explicitly set 0 is still written.
            get => __pbn__OtcInstanceId ?? default(uint);
            set => __pbn__OtcInstanceId = value;
        }
        public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
        public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

        /// <summary>
        /// The list is get-only: the deserializer appends to this instance, and an empty list puts
        /// nothing on the wire, so a receiver cannot tell an empty list from an absent one.
        /// </summary>
        [global::ProtoBuf.ProtoMember(2, Name = @"tail_management_configurations")]
        public global::System.Collections.Generic.List<TailManagementConfiguration> TailManagementConfigurations { get; } = new global::System.Collections.Generic.List<TailManagementConfiguration>();

        [global::ProtoBuf.ProtoMember(3, Name = @"group_tail_management_configurations")]
        public global::System.Collections.Generic.List<GroupTailManagementConfiguration> GroupTailManagementConfigurations { get; } = new global::System.Collections.Generic.List<GroupTailManagementConfiguration>();

    }

    [global::ProtoBuf.ProtoContract()]
    public class TailManagementConfigurationReport : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Both flags read false when absent; the ShouldSerialize methods distinguish a false that
        /// was sent from a flag that was never sent.
        /// </summary>
        private bool? __pbn__IsSnapshot;
        [global::ProtoBuf.ProtoMember(1, Name = @"is_snapshot")]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot ?? default(bool);
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        private bool? __pbn__IsLastPart;
        [global::ProtoBuf.ProtoMember(2, Name = @"is_last_part")]
        public bool IsLastPart
        {
            get => __pbn__IsLastPart ?? default(bool);
            set => __pbn__IsLastPart = value;
        }
        public bool ShouldSerializeIsLastPart() => __pbn__IsLastPart != null;
        public void ResetIsLastPart() => __pbn__IsLastPart = null;

        /// <summary>
        /// Unlike the update message, this report has no instance id and no group list.
        /// </summary>
        [global::ProtoBuf.ProtoMember(3, Name = @"tail_management_configurations")]
        public global::System.Collections.Generic.List<TailManagementConfiguration> TailManagementConfigurations { get; } = new global::System.Collections.Generic.List<TailManagementConfiguration>();

    }

    /// <summary>
    /// Tags 1 to 3 match TailManagementConfigurationReport. A reader using that class can decode
    /// this message, but it keeps tags 4 to 6 only as extension data.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class TailManagementConfigurationReport2 : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private bool? __pbn__IsSnapshot;
        [global::ProtoBuf.ProtoMember(1, Name = @"is_snapshot")]
        public bool IsSnapshot
        {
            get => __pbn__IsSnapshot ?? default(bool);
            set => __pbn__IsSnapshot = value;
        }
        public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
        public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

        private bool? __pbn__IsLastPart;
        [global::ProtoBuf.ProtoMember(2, Name = @"is_last_part")]
        public bool IsLastPart
        {
            get => __pbn__IsLastPart ?? default(bool);
            set => __pbn__IsLastPart = value;
        }
        public bool ShouldSerializeIsLastPart() => __pbn__IsLastPart != null;
        public void ResetIsLastPart() => __pbn__IsLastPart = null;

        /// <summary>
        /// Tags are declared out of order (4, 6, 3, 5). The tag numbers, not member order, identify
        /// the fields on the wire, so changing them breaks compatibility with existing data.
        /// </summary>
        [global::ProtoBuf.ProtoMember(4, Name = @"default_tail_management_configuration")]
        public TailManagementConfiguration DefaultTailManagementConfiguration { get; set; }

        /// <summary>
        /// A null default is not written, and the property stays null after decoding a message that
        /// lacks it.
        /// </summary>
        [global::ProtoBuf.ProtoMember(6, Name = @"default_group_tail_management_configuration")]
        public GroupTailManagementConfiguration DefaultGroupTailManagementConfiguration { get; set; }

        [global::ProtoBuf.ProtoMember(3, Name = @"tail_management_configurations")]
        public global::System.Collections.Generic.List<TailManagementConfiguration> TailManagementConfigurations { get; } = new global::System.Collections.Generic.List<TailManagementConfiguration>();

        [global::ProtoBuf.ProtoMember(5, Name = @"group_tail_management_configurations")]
        public global::System.Collections.Generic.List<GroupTailManagementConfiguration> GroupTailManagementConfigurations { get; } = new global::System.Collections.Generic.List<GroupTailManagementConfiguration>();

    }

    /// <summary>
    /// Carries only the instance id; while it is unset and no extension data is held, the message
    /// encodes to zero bytes.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public class RequestTailManagementConfigurationMetadata : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private uint? __pbn__OtcInstanceId;
        [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
        public uint OtcInstanceId
        {
            get => __pbn__OtcInstanceId ?? default(uint);
            set => __pbn__OtcInstanceId = value;
        }
        public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
        public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

    }

    [global::ProtoBuf.ProtoContract()]
    public class TailManagementConfigurationMetadata : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private string __pbn__Metadata;
        [global::ProtoBuf.ProtoMember(1, Name = @"metadata")]
        [global::System.ComponentModel.DefaultValue("")]
        public string Metadata
        {
            // An unset string reads as empty but is not written. Assigning an empty string
            // explicitly makes ShouldSerializeMetadata true, so an empty value is then sent; the
            // same holds for GroupMetadata.
            get => __pbn__Metadata ?? "";
            set => __pbn__Metadata = value;
        }
        public bool ShouldSerializeMetadata() => __pbn__Metadata != null;
        public void ResetMetadata() => __pbn__Metadata = null;

        private string __pbn__GroupMetadata;
        [global::ProtoBuf.ProtoMember(2, Name = @"group_metadata")]
        [global::System.ComponentModel.DefaultValue("")]
        public string GroupMetadata
        {
            get => __pbn__GroupMetadata ?? "";
            set => __pbn__GroupMetadata = value;
        }
        public bool ShouldSerializeGroupMetadata() => __pbn__GroupMetadata != null;
        public void ResetGroupMetadata() => __pbn__GroupMetadata = null;

    }

    [global::ProtoBuf.ProtoContract()]
    public class TailManagementConfiguration : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Removed uses tag 2 although it is declared first. It reads false when unset, so only
        /// ShouldSerializeRemoved shows whether the flag was sent.
        /// </summary>
        private bool? __pbn__Removed;
        [global::ProtoBuf.ProtoMember(2, Name = @"removed")]
        public bool Removed
        {
            get => __pbn__Removed ?? default(bool);
            set => __pbn__Removed = value;
        }
        public bool ShouldSerializeRemoved() => __pbn__Removed != null;
        public void ResetRemoved() => __pbn__Removed = null;

        /// <summary>
        /// This class does not check its key list or its entry list for duplicates or emptiness.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"hedge_balance_keys")]
        public global::System.Collections.Generic.List<HedgeBalanceKey> HedgeBalanceKeys { get; } = new global::System.Collections.Generic.List<HedgeBalanceKey>();

        [global::ProtoBuf.ProtoMember(3, Name = @"configuration_entries")]
        public global::System.Collections.Generic.List<ConfigurationEntry> ConfigurationEntries { get; } = new global::System.Collections.Generic.List<ConfigurationEntry>();

    }

    [global::ProtoBuf.ProtoContract()]
    public class GroupTailManagementConfiguration : global::ProtoBuf.IExtensible
    {
        private global::ProtoBuf.IExtension __pbn__extensionData;
        global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        private bool? __pbn__Removed;
        [global::ProtoBuf.ProtoMember(2, Name = @"removed")]
        public bool Removed
        {
            get => __pbn__Removed ?? default(bool);
            set => __pbn__Removed = value;
        }
        public bool ShouldSerializeRemoved() => __pbn__Removed != null;
        public void ResetRemoved() => __pbn__Removed = null;

        /// <summary>
        /// Has the same tag layout as TailManagementConfiguration, but tag 1 holds GroupKey values
        /// instead of HedgeBalanceKey values.
        /// </summary>
        [global::ProtoBuf.ProtoMember(1, Name = @"group_keys")]
        public global::System.Collections.Generic.List<GroupKey> GroupKeys { get; } = new global::System.Collections.Generic.List<GroupKey>();

        [global::ProtoBuf.ProtoMember(3, Name = @"configuration_entries")]
        public global::System.Collections.Generic.List<ConfigurationEntry> ConfigurationEntries { get; } = new global::System.Collections.Generic.List<ConfigurationEntry>();

    }

}
#pragma warning restore CS1591, CS0612, CS3021, IDE1006
