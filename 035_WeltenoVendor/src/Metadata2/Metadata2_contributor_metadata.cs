/*
 * Defines protobuf-net message contracts for two request and report pairs. A
 * ContributorMetadataRequest carrying one group id is answered by a ContributorMetadataReport
 * holding a repeated list of ContributorMetadata entries. An OptionMaturityListRequest naming an
 * underlying contract is answered by an OptionMaturityListReport of OptionMaturityMetadata
 * entries. Optional scalars keep a nullable backing field so that unset can be told apart from an
 * explicit zero, false or empty string, and paired ShouldSerialize and Reset methods expose that
 * state to the serializer. Every class also keeps an extension slot, so wire fields it does not
 * declare are carried across a read and write round trip.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using global::ProtoBuf;
namespace Metadata2
{
  [global::ProtoBuf.ProtoContract()]
  public class ContributorMetadataRequest : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Holds wire fields whose tag numbers this class does not declare; protobuf-net stores them
    /// here while reading so they can be written out again when the object is serialized.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// Called by protobuf-net through IExtensible. With createIfMissing false it can return null
    /// when no unknown field was read; with true it allocates the store into the field above on
    /// first use and reuses it afterwards.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Null means the field was never assigned or was reset. The public property hides this by
    /// returning 0, so ShouldSerializeContributorGroupId is the way to tell unset from an explicit
    /// zero.
    /// </summary>
    private int? __pbn__ContributorGroupId;
    /// <summary>
    /// ZigZag maps signed values to small unsigned ones before varint encoding: 0 becomes 0, -1
    /// becomes 1, 1 becomes 2 and -2 becomes 3. A -1 therefore takes one byte instead of the ten a
    /// plain negative int32 would take. Changing the format breaks agreement with peers reading the
    /// same field.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = "contributor_group_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int ContributorGroupId
    {
      // Unset and an explicit 0 read the same here; only the backing field keeps the difference.
      get => __pbn__ContributorGroupId ?? default(int);
      // Any assignment, including 0, marks the field as set, so ShouldSerializeContributorGroupId
      // returns true and the zero is written. Calling ResetContributorGroupId is what returns it
      // to the unset state.
      set => __pbn__ContributorGroupId = value;
    }
    /// <summary>Gets whether the value for ContributorGroupId is set</summary>
    public bool ShouldSerializeContributorGroupId() => __pbn__ContributorGroupId != null;
    /// <summary>Resets the value of ContributorGroupId</summary>
    public void ResetContributorGroupId() => __pbn__ContributorGroupId = null;

  }

  [global::ProtoBuf.ProtoContract()]
  public class ContributorMetadataReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Readonly and created with the object, so the list is never null. protobuf-net adds decoded
    /// entries into this same instance, which means deserializing into an object that already holds
    /// entries appends to them.
    /// </summary>
    private readonly global::System.Collections.Generic.List<ContributorMetadata> _contributorMetadatas = new global::System.Collections.Generic.List<ContributorMetadata>();
    /// <summary>
    /// Tag 1 is repeated: each ContributorMetadata is written as its own tag-1 message in list
    /// order. An empty list writes nothing, so an empty report and a report with no entries look
    /// identical on the wire.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = "contributor_metadata")]
    public global::System.Collections.Generic.List<ContributorMetadata> ContributorMetadatas => _contributorMetadatas;

  }

  [global::ProtoBuf.ProtoContract()]
  public class ContributorMetadata : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Same set-versus-unset scheme as the request's group id: null means absent and the getter
    /// yields 0. The value is also ZigZag encoded, so -2 goes out as 3.
    /// </summary>
    private int? __pbn__ContributorId;
    [global::ProtoBuf.ProtoMember(1, Name = "contributor_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int ContributorId
    {
      get => __pbn__ContributorId ?? default(int);
      set => __pbn__ContributorId = value;
    }
    /// <summary>Gets whether the value for ContributorId is set</summary>
    public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
    /// <summary>Resets the value of ContributorId</summary>
    public void ResetContributorId() => __pbn__ContributorId = null;

    /// <summary>
    /// A null backing string marks Name as absent. The getter turns that into an empty string so
    /// callers never see null, while an explicitly assigned empty string still counts as set and is
    /// written. Assigning null through the setter has the same effect as ResetName.
    /// </summary>
    private string __pbn__Name;
    /// <summary>
    /// DefaultValue("") matches what the getter returns when the field is unset, so the declared
    /// default and the read value agree.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = "name")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Name
    {
      get => __pbn__Name ?? "";
      set => __pbn__Name = value;
    }
    /// <summary>Gets whether the value for Name is set</summary>
    public bool ShouldSerializeName() => __pbn__Name != null;
    /// <summary>Resets the value of Name</summary>
    public void ResetName() => __pbn__Name = null;

    private string __pbn__Description;
    [global::ProtoBuf.ProtoMember(3, Name = "description")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Description
    {
      get => __pbn__Description ?? "";
      set => __pbn__Description = value;
    }
    /// <summary>Gets whether the value for Description is set</summary>
    public bool ShouldSerializeDescription() => __pbn__Description != null;
    /// <summary>Resets the value of Description</summary>
    public void ResetDescription() => __pbn__Description = null;

    /// <summary>
    /// Deleted is three-state underneath: null when unset, then false or true. The getter folds
    /// unset into false, so code that reads only Deleted cannot tell an entry that never carried
    /// the flag from one explicitly marked false.
    /// </summary>
    private bool? __pbn__Deleted;
    [global::ProtoBuf.ProtoMember(4, Name = "deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    /// <summary>Gets whether the value for Deleted is set</summary>
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    /// <summary>Resets the value of Deleted</summary>
    public void ResetDeleted() => __pbn__Deleted = null;

  }

  [global::ProtoBuf.ProtoContract()]
  public class OptionMaturityListRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// IsRequired on a plain auto-property: there is no unset state and no ShouldSerialize pair,
    /// and the value is written even when it is 0. It is a uint sent as a plain varint, not ZigZag.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = "underlying_contract_id")]
    public uint UnderlyingContractId { get; set; }
  }

  [global::ProtoBuf.ProtoContract()]
  public class OptionMaturityListReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Never null; decoded OptionMaturityMetadata entries are added here in the order they arrive,
    /// one tag-1 message each.
    /// </summary>
    private readonly global::System.Collections.Generic.List<OptionMaturityMetadata> _optionMaturities = new global::System.Collections.Generic.List<OptionMaturityMetadata>();
    [global::ProtoBuf.ProtoMember(1, Name = "option_maturities")]
    public global::System.Collections.Generic.List<OptionMaturityMetadata> OptionMaturities => _optionMaturities;

  }

  [global::ProtoBuf.ProtoContract()]
  public class OptionMaturityMetadata : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Id, Name and Description are required and have no backing field, unlike the optional members
    /// below. Their getters do not substitute an empty string, so an instance built in code holds
    /// null in them until they are assigned.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = "id")]
    public string Id { get; set; }

    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = "name")]
    public string Name { get; set; }

    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = "description")]
    public string Description { get; set; }

    private string __pbn__CfiCode;
    /// <summary>
    /// An unset CfiCode reads as an empty string; the getter applies no check to the text, so
    /// whatever string was assigned or decoded is returned unchanged.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, Name = "cfi_code")]
    [global::System.ComponentModel.DefaultValue("")]
    public string CfiCode
    {
      get => __pbn__CfiCode ?? "";
      set => __pbn__CfiCode = value;
    }
    /// <summary>Gets whether the value for CfiCode is set</summary>
    public bool ShouldSerializeCfiCode() => __pbn__CfiCode != null;
    /// <summary>Resets the value of CfiCode</summary>
    public void ResetCfiCode() => __pbn__CfiCode = null;

    private bool? __pbn__Deleted;
    /// <summary>
    /// Tags identify fields on the wire, not their position in the class. Deleted uses 7 while
    /// Reserved1 further down uses 5, and changing either number breaks agreement with peers.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, Name = "deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    /// <summary>Gets whether the value for Deleted is set</summary>
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    /// <summary>Resets the value of Deleted</summary>
    public void ResetDeleted() => __pbn__Deleted = null;

    private long? __pbn__LastTradingDate;
    /// <summary>
    /// A signed long sent ZigZag, so a negative value such as -1 costs one byte (encoded as 1).
    /// Unset reads as 0, which ShouldSerializeLastTradingDate distinguishes from an explicit 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, Name = "last_trading_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long LastTradingDate
    {
      get => __pbn__LastTradingDate ?? default(long);
      set => __pbn__LastTradingDate = value;
    }
    /// <summary>Gets whether the value for LastTradingDate is set</summary>
    public bool ShouldSerializeLastTradingDate() => __pbn__LastTradingDate != null;
    /// <summary>Resets the value of LastTradingDate</summary>
    public void ResetLastTradingDate() => __pbn__LastTradingDate = null;

    /// <summary>
    /// WellKnown writes the DateTime as a google.protobuf.Timestamp, seconds and nanoseconds since
    /// the Unix epoch. There is no ShouldSerialize pair because null already means absent and
    /// nothing is written. The member carries tag 20 even though it is declared between tags 8 and
    /// 9.
    /// </summary>
    [global::ProtoBuf.ProtoMember(20, Name = "last_trading_date_time_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
    public DateTime? LastTradingDateTimeUtcTimestamp { get; set; }

    private string __pbn__MaturityMonthYear;
    [global::ProtoBuf.ProtoMember(9, Name = "maturity_month_year")]
    [global::System.ComponentModel.DefaultValue("")]
    public string MaturityMonthYear
    {
      get => __pbn__MaturityMonthYear ?? "";
      set => __pbn__MaturityMonthYear = value;
    }
    /// <summary>Gets whether the value for MaturityMonthYear is set</summary>
    public bool ShouldSerializeMaturityMonthYear() => __pbn__MaturityMonthYear != null;
    /// <summary>Resets the value of MaturityMonthYear</summary>
    public void ResetMaturityMonthYear() => __pbn__MaturityMonthYear = null;

    private string __pbn__InstrumentGroupName;
    [global::ProtoBuf.ProtoMember(10, Name = "instrument_group_name")]
    [global::System.ComponentModel.DefaultValue("")]
    public string InstrumentGroupName
    {
      get => __pbn__InstrumentGroupName ?? "";
      set => __pbn__InstrumentGroupName = value;
    }
    /// <summary>Gets whether the value for InstrumentGroupName is set</summary>
    public bool ShouldSerializeInstrumentGroupName() => __pbn__InstrumentGroupName != null;
    /// <summary>Resets the value of InstrumentGroupName</summary>
    public void ResetInstrumentGroupName() => __pbn__InstrumentGroupName = null;

    private bool? __pbn__InstrumentGroupEmpty;
    /// <summary>
    /// Another three-state flag: the getter folds unset into false, so check
    /// ShouldSerializeInstrumentGroupEmpty when the difference matters.
    /// </summary>
    [global::ProtoBuf.ProtoMember(17, Name = "instrument_group_empty")]
    public bool InstrumentGroupEmpty
    {
      get => __pbn__InstrumentGroupEmpty ?? default(bool);
      set => __pbn__InstrumentGroupEmpty = value;
    }
    /// <summary>Gets whether the value for InstrumentGroupEmpty is set</summary>
    public bool ShouldSerializeInstrumentGroupEmpty() => __pbn__InstrumentGroupEmpty != null;
    /// <summary>Resets the value of InstrumentGroupEmpty</summary>
    public void ResetInstrumentGroupEmpty() => __pbn__InstrumentGroupEmpty = null;

    private uint? __pbn__ListingPeriodType;
    /// <summary>
    /// ListingPeriodType and ListingPeriodValue are independent unsigned fields, each with its own
    /// set flag; nothing here requires both to be present together or checks one against the other.
    /// </summary>
    [global::ProtoBuf.ProtoMember(18, Name = "listing_period_type")]
    public uint ListingPeriodType
    {
      get => __pbn__ListingPeriodType ?? default(uint);
      set => __pbn__ListingPeriodType = value;
    }
    /// <summary>Gets whether the value for ListingPeriodType is set</summary>
    public bool ShouldSerializeListingPeriodType() => __pbn__ListingPeriodType != null;
    /// <summary>Resets the value of ListingPeriodType</summary>
    public void ResetListingPeriodType() => __pbn__ListingPeriodType = null;

    private uint? __pbn__ListingPeriodValue;
    [global::ProtoBuf.ProtoMember(19, Name = "listing_period_value")]
    public uint ListingPeriodValue
    {
      get => __pbn__ListingPeriodValue ?? default(uint);
      set => __pbn__ListingPeriodValue = value;
    }
    /// <summary>Gets whether the value for ListingPeriodValue is set</summary>
    public bool ShouldSerializeListingPeriodValue() => __pbn__ListingPeriodValue != null;
    /// <summary>Resets the value of ListingPeriodValue</summary>
    public void ResetListingPeriodValue() => __pbn__ListingPeriodValue = null;

    private bool? __pbn__Reserved1;
    /// <summary>
    /// Tag 5, although declared last. It follows the same nullable-bool pattern as Deleted, and
    /// unset reads as false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, Name = "reserved1")]
    public bool Reserved1
    {
      get => __pbn__Reserved1 ?? default(bool);
      set => __pbn__Reserved1 = value;
    }
    /// <summary>Gets whether the value for Reserved1 is set</summary>
    public bool ShouldSerializeReserved1() => __pbn__Reserved1 != null;
    /// <summary>Resets the value of Reserved1</summary>
    public void ResetReserved1() => __pbn__Reserved1 = null;

  }

}
