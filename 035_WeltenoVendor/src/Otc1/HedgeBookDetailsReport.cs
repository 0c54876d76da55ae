/*
 * Declares data-only message classes that protobuf-net reads and writes by the numeric tags on
 * their members, with no logic beyond tracking which fields were set. Scalar and string values sit
 * in nullable backing fields, so a getter can return a default when nothing was assigned, while
 * the matching ShouldSerialize method tells protobuf-net to write only assigned fields and Reset
 * clears that mark again. Repeated fields are read-only lists created with the object, which the
 * serializer fills by appending. The report nests BalanceItem and BalanceItemsLink lists, both of
 * which refer to BalanceItemKey values, and several requests carry a HedgeBalanceKey. Each class
 * keeps an extension store, so fields under tags it does not map survive a read followed by a
 * write.
 */
namespace Otc1
{
  /// <summary>
  /// With a bare ProtoContract, only the ProtoMember tag numbers define the wire layout, so
  /// renaming a C# property keeps payloads compatible but changing a tag number does not.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class HedgeBookDetailsReport : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Stays null until protobuf-net meets a tag this class does not map, or until
    /// GetExtensionObject is called with createIfMissing true.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// Nullable so that "never set" differs from false: an unset flag reads false and is left off
    /// the wire, while an explicit false is written.
    /// </summary>
    private bool? __pbn__IsSnapshot;
    private bool? __pbn__IsLastPart;

    [global::ProtoBuf.ProtoMember(1, Name = @"is_snapshot")]
    public bool IsSnapshot
    {
      get => __pbn__IsSnapshot ?? default(bool);
      set => __pbn__IsSnapshot = value;
    }
    /// <summary>
    /// protobuf-net finds ShouldSerialize plus the property name by convention and skips the member
    /// whenever this returns false.
    /// </summary>
    public bool ShouldSerializeIsSnapshot() => __pbn__IsSnapshot != null;
    /// <summary>
    /// After a reset the getter falls back to false and the field is no longer written, the same as
    /// a freshly built instance.
    /// </summary>
    public void ResetIsSnapshot() => __pbn__IsSnapshot = null;

    [global::ProtoBuf.ProtoMember(2, Name = @"is_last_part")]
    public bool IsLastPart
    {
      get => __pbn__IsLastPart ?? default(bool);
      set => __pbn__IsLastPart = value;
    }
    public bool ShouldSerializeIsLastPart() => __pbn__IsLastPart != null;
    public void ResetIsLastPart() => __pbn__IsLastPart = null;

    /// <summary>
    /// Tags 3 to 5 are not mapped by this class, so any such fields in incoming bytes end up in the
    /// extension store rather than in a property.
    /// </summary>
    private readonly global::System.Collections.Generic.List<BalanceItem> _BalanceItems = new global::System.Collections.Generic.List<BalanceItem>();
    [global::ProtoBuf.ProtoMember(6, Name = @"balance_items")]
    public global::System.Collections.Generic.List<BalanceItem> BalanceItems => _BalanceItems;

    private readonly global::System.Collections.Generic.List<BalanceItemsLink> _ItemsLinks = new global::System.Collections.Generic.List<BalanceItemsLink>();
    /// <summary>
    /// Filled the same way as BalanceItems; nothing here checks that a link's keys match any entry
    /// in BalanceItems.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, Name = @"items_links")]
    public global::System.Collections.Generic.List<BalanceItemsLink> ItemsLinks => _ItemsLinks;
    /// <summary>
    /// Passing the field by ref lets the helper create the store on first demand and write it back
    /// into this instance.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  [global::ProtoBuf.ProtoContract()]
  public class BalanceItemKey : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// Backing field for ItemId; null means absent, which the getter reports as an empty string.
    /// </summary>
    private string __pbn__ItemId;
    private uint? __pbn__item_type;

    [global::ProtoBuf.ProtoMember(1, Name = @"item_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ItemId
    {
      // Null reads as "", but assigning "" still marks the field as present, so an empty string is
      // written; only assigning null or calling ResetItemId leaves it out.
      get => __pbn__ItemId ?? "";
      set => __pbn__ItemId = value;
    }
    public bool ShouldSerializeItemId() => __pbn__ItemId != null;
    public void ResetItemId() => __pbn__ItemId = null;

    /// <summary>
    /// Stored as a raw uint rather than as ItemType, so any number round-trips unchanged. To read
    /// it as the enum, cast it: a stored 2 gives ItemType.HedgeOrder. An unset field reads 0, which
    /// matches no ItemType member.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    public uint item_type
    {
      get => __pbn__item_type ?? default(uint);
      set => __pbn__item_type = value;
    }
    public bool ShouldSerializeitem_type() => __pbn__item_type != null;
    public void Resetitem_type() => __pbn__item_type = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Nested enum whose values start at 1, so 0 is not a member; no property in this class uses
    /// it, and it lines up with item_type only by value.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ItemType
    {

      [global::ProtoBuf.ProtoEnum(Name = @"CASH_ORDER")]
      CashOrder = 1,

      [global::ProtoBuf.ProtoEnum(Name = @"HEDGE_ORDER")]
      HedgeOrder = 2,

      [global::ProtoBuf.ProtoEnum(Name = @"BALANCE_OFFSET")]
      BalanceOffset = 3
    }
  }

  [global::ProtoBuf.ProtoContract()]
  public class BalanceItem : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private bool? __pbn__Deleted;
    private string __pbn__Username;
    private string __pbn__Comment;
    private uint? __pbn__ContractId;

    /// <summary>
    /// Reference-typed members carry no presence flag: null means the field is absent and nothing
    /// is written for it.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = @"item_key")]
    public BalanceItemKey ItemKey { get; set; }

    /// <summary>
    /// An unset Deleted reads false but is not written; assigning false explicitly puts the field
    /// on the wire.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = @"deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;

    /// <summary>
    /// The WellKnown format maps DateTime to google.protobuf.Timestamp; a null value leaves the
    /// field out entirely.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = @"utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
    public global::System.DateTime? UtcTimestamp { get; set; }

    [global::ProtoBuf.ProtoMember(4, Name = @"units")]
    public Quarevia.Decimal Units { get; set; }

    [global::ProtoBuf.ProtoMember(5, Name = @"open_units")]
    public Quarevia.Decimal OpenUnits { get; set; }

    [global::ProtoBuf.ProtoMember(6, Name = @"units_name")]
    public Shared1.Text UnitsName { get; set; }

    /// <summary>
    /// The DefaultValue attribute agrees with the getter's "" fallback, while the ShouldSerialize
    /// method, not the attribute, decides whether the field is written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, Name = @"username")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Username
    {
      get => __pbn__Username ?? "";
      set => __pbn__Username = value;
    }
    public bool ShouldSerializeUsername() => __pbn__Username != null;
    public void ResetUsername() => __pbn__Username = null;

    [global::ProtoBuf.ProtoMember(8, Name = @"comment")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Comment
    {
      get => __pbn__Comment ?? "";
      set => __pbn__Comment = value;
    }
    public bool ShouldSerializeComment() => __pbn__Comment != null;
    public void ResetComment() => __pbn__Comment = null;

    /// <summary>
    /// Reads 0 when unset; ShouldSerializeContractId is the only way to tell an explicit 0 from a
    /// missing value.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, Name = @"contract_id")]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Pairs two BalanceItemKey references, each with its own size and units. Both keys are
  /// independent and may be null, and nothing here checks that they differ.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class BalanceItemsLink : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// Like BalanceItem.Deleted, an explicit false is written while an unset value is not.
    /// </summary>
    private bool? __pbn__Deleted;

    [global::ProtoBuf.ProtoMember(1, Name = @"deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;

    [global::ProtoBuf.ProtoMember(2, Name = @"link_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
    public global::System.DateTime? LinkUtcTimestamp { get; set; }

    [global::ProtoBuf.ProtoMember(3, Name = @"first_item_key")]
    public BalanceItemKey FirstItemKey { get; set; }

    [global::ProtoBuf.ProtoMember(4, Name = @"second_item_key")]
    public BalanceItemKey SecondItemKey { get; set; }

    /// <summary>
    /// The first and second sizes are separate members, and no code here converts one into the
    /// other.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, Name = @"size_in_first_item_units")]
    public Quarevia.Decimal SizeInFirstItemUnits { get; set; }

    [global::ProtoBuf.ProtoMember(6, Name = @"first_item_units")]
    public Shared1.Text FirstItemUnits { get; set; }

    [global::ProtoBuf.ProtoMember(7, Name = @"size_in_second_item_units")]
    public Quarevia.Decimal SizeInSecondItemUnits { get; set; }

    [global::ProtoBuf.ProtoMember(8, Name = @"second_item_units")]
    public Shared1.Text SecondItemUnits { get; set; }
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Every scalar and string member follows the same presence pattern, so a sender writes only what
  /// it assigned.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class OffsetHedgeBalanceRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__OtcInstanceId;
    private string __pbn__Username;
    private string __pbn__Comment;
    private bool? __pbn__ZeroBalance;

    /// <summary>
    /// An unset id reads 0 and is not sent; an explicit 0 is sent, so callers that need to tell the
    /// two apart must use ShouldSerializeOtcInstanceId.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

    /// <summary>
    /// HedgeBalanceKey and HedgeBalanceOffset are plain references, so null leaves them out.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = @"hedge_balance_key")]
    public HedgeBalanceKey HedgeBalanceKey { get; set; }

    [global::ProtoBuf.ProtoMember(3, Name = @"hedge_balance_offset")]
    public Quarevia.Decimal HedgeBalanceOffset { get; set; }

    [global::ProtoBuf.ProtoMember(4, Name = @"username")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Username
    {
      get => __pbn__Username ?? "";
      set => __pbn__Username = value;
    }
    public bool ShouldSerializeUsername() => __pbn__Username != null;
    public void ResetUsername() => __pbn__Username = null;

    [global::ProtoBuf.ProtoMember(5, Name = @"comment")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Comment
    {
      get => __pbn__Comment ?? "";
      set => __pbn__Comment = value;
    }
    public bool ShouldSerializeComment() => __pbn__Comment != null;
    public void ResetComment() => __pbn__Comment = null;

    /// <summary>
    /// Independent of HedgeBalanceOffset: nothing in this class links the two or stops both from
    /// being set at once.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, Name = @"zero_balance")]
    public bool ZeroBalance
    {
      get => __pbn__ZeroBalance ?? default(bool);
      set => __pbn__ZeroBalance = value;
    }
    public bool ShouldSerializeZeroBalance() => __pbn__ZeroBalance != null;
    public void ResetZeroBalance() => __pbn__ZeroBalance = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Maps no fields, so a new instance serializes to zero bytes, and anything received is kept only
  /// in the extension store.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class OffsetHedgeBalanceResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Carries an instance id and a raw action code; both use nullable backing fields for presence.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ChangeOtcStateRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__OtcInstanceId;
    private uint? __pbn__action;

    [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

    /// <summary>
    /// Raw uint matched to the nested Action enum by value. Because ActionActivate is 0, an unset
    /// action reads as ActionActivate yet is not written, while an explicit 0 is written as tag 2
    /// with value 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    public uint action
    {
      get => __pbn__action ?? default(uint);
      set => __pbn__action = value;
    }
    public bool ShouldSerializeaction() => __pbn__action != null;
    public void Resetaction() => __pbn__action = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Values start at 0, so the type's default value and an unset action both correspond to
    /// ActionActivate.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum Action
    {

      [global::ProtoBuf.ProtoEnum(Name = @"ACTION_ACTIVATE")]
      ActionActivate = 0,

      [global::ProtoBuf.ProtoEnum(Name = @"ACTION_SUSPEND")]
      ActionSuspend = 1
    }
  }

  /// <summary>
  /// Like the other result types, it carries only the extension store and encodes as an empty
  /// message.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ChangeOtcStateResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Six of its seven members use nullable backing fields; Qty is a reference, so null is its only
  /// form of "absent".
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class FillCashOrderRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__OtcInstanceId;
    private string __pbn__ChainOrderId;
    private int? __pbn__AccountId;
    private uint? __pbn__ContractId;
    private long? __pbn__ScaledFillPrice;
    private string __pbn__ContributorId;

    [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

    [global::ProtoBuf.ProtoMember(2, Name = @"chain_order_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ChainOrderId
    {
      get => __pbn__ChainOrderId ?? "";
      set => __pbn__ChainOrderId = value;
    }
    public bool ShouldSerializeChainOrderId() => __pbn__ChainOrderId != null;
    public void ResetChainOrderId() => __pbn__ChainOrderId = null;

    /// <summary>
    /// ZigZag keeps small negative ids short: -1 encodes as varint 1, 1 as 2, and -2 as 3, whereas
    /// a plain varint would need ten bytes for any negative int.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;

    [global::ProtoBuf.ProtoMember(4, Name = @"contract_id")]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;

    /// <summary>
    /// Reference-typed quantity; a null Qty is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, Name = @"qty")]
    public Quarevia.Decimal Qty { get; set; }

    /// <summary>
    /// A signed 64-bit value, also ZigZag-encoded, so negative prices stay compact; unset reads 0
    /// and is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, Name = @"scaled_fill_price", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long ScaledFillPrice
    {
      get => __pbn__ScaledFillPrice ?? default(long);
      set => __pbn__ScaledFillPrice = value;
    }
    public bool ShouldSerializeScaledFillPrice() => __pbn__ScaledFillPrice != null;
    public void ResetScaledFillPrice() => __pbn__ScaledFillPrice = null;

    /// <summary>
    /// Same string rule as the other ids here: "" is written once assigned, and null drops the
    /// field.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, Name = @"contributor_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ContributorId
    {
      get => __pbn__ContributorId ?? "";
      set => __pbn__ContributorId = value;
    }
    public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
    public void ResetContributorId() => __pbn__ContributorId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  [global::ProtoBuf.ProtoContract()]
  public class FillCashOrderResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Uses the reverse tag order of OffsetHedgeBalanceRequest, with the key at tag 1 and the
  /// instance id at tag 2, so the two classes must not be decoded from each other's bytes.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ArchiveHedgeBalanceDetailsRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__OtcInstanceId;

    [global::ProtoBuf.ProtoMember(1, Name = @"hedge_balance_key")]
    public HedgeBalanceKey HedgeBalanceKey { get; set; }

    [global::ProtoBuf.ProtoMember(2, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Empty result; a default instance serializes to zero bytes.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ArchiveHedgeBalanceDetailsResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Wraps a HedgeBalanceDetails with an archive id, a deleted flag and a timestamp; each is
  /// optional on its own.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class ArchivedHedgeBalanceDetails : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private bool? __pbn__Deleted;
    private string __pbn__ArchiveId;

    [global::ProtoBuf.ProtoMember(1, Name = @"deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    public void ResetDeleted() => __pbn__Deleted = null;

    /// <summary>
    /// Null reads as ""; assign null or call ResetArchiveId to keep the field off the wire.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = @"archive_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ArchiveId
    {
      get => __pbn__ArchiveId ?? "";
      set => __pbn__ArchiveId = value;
    }
    public bool ShouldSerializeArchiveId() => __pbn__ArchiveId != null;
    public void ResetArchiveId() => __pbn__ArchiveId = null;

    [global::ProtoBuf.ProtoMember(3, Name = @"hedge_balance_details")]
    public HedgeBalanceDetails HedgeBalanceDetails { get; set; }

    /// <summary>
    /// Nullable, so a record without a timestamp is left out rather than sent as a zero Timestamp.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, Name = @"archive_utc_timestamp", DataFormat = global::ProtoBuf.DataFormat.WellKnown)]
    public global::System.DateTime? ArchiveUtcTimestamp { get; set; }
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// All four selectors are optional on their own; each one left unset is simply not written, and
  /// this class does not require any of them.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class BalanceItemsLinksRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__OtcInstanceId;
    private string __pbn__ItemId;
    private int? __pbn__AccountId;
    private uint? __pbn__ContractId;

    [global::ProtoBuf.ProtoMember(1, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;

    [global::ProtoBuf.ProtoMember(2, Name = @"item_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ItemId
    {
      get => __pbn__ItemId ?? "";
      set => __pbn__ItemId = value;
    }
    public bool ShouldSerializeItemId() => __pbn__ItemId != null;
    public void ResetItemId() => __pbn__ItemId = null;

    /// <summary>
    /// ZigZag, as in FillCashOrderRequest, so negative ids stay compact.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = @"account_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;

    [global::ProtoBuf.ProtoMember(4, Name = @"contract_id")]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Holds the same element types as HedgeBookDetailsReport, but under tags 1 and 2 instead of 6
  /// and 7, so a report's bytes would not fill these lists.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class BalanceItemsLinksResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;

    /// <summary>
    /// Created inline and never null; decoded entries are appended.
    /// </summary>
    private readonly global::System.Collections.Generic.List<BalanceItem> _BalanceItems = new global::System.Collections.Generic.List<BalanceItem>();
    [global::ProtoBuf.ProtoMember(1, Name = @"balance_items")]
    public global::System.Collections.Generic.List<BalanceItem> BalanceItems => _BalanceItems;

    private readonly global::System.Collections.Generic.List<BalanceItemsLink> _ItemsLinks = new global::System.Collections.Generic.List<BalanceItemsLink>();
    [global::ProtoBuf.ProtoMember(2, Name = @"items_links")]
    public global::System.Collections.Generic.List<BalanceItemsLink> ItemsLinks => _ItemsLinks;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Carries no fields; an empty payload decodes into a usable instance.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class UpdateTailManagementConfigurationResult : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// The only classes here whose boolean default is true rather than false.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TailManagementConfigurationSubscription : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private bool? __pbn__Subscribe;
    private uint? __pbn__OtcInstanceId;

    /// <summary>
    /// Unset reads true and is not written; assigning false marks it present so false goes on the
    /// wire, and ResetSubscribe makes it read true again.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = @"subscribe")]
    [global::System.ComponentModel.DefaultValue(true)]
    public bool Subscribe
    {
      get => __pbn__Subscribe ?? true;
      set => __pbn__Subscribe = value;
    }
    public bool ShouldSerializeSubscribe() => __pbn__Subscribe != null;
    public void ResetSubscribe() => __pbn__Subscribe = null;

    /// <summary>
    /// Unset reads 0 and is omitted; an explicit 0 is written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  /// <summary>
  /// Same tags, types and defaults as TailManagementConfigurationSubscription, so bytes written
  /// from one decode into the other with the same values.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TailManagementConfigurationSubscription2 : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    private bool? __pbn__Subscribe;
    private uint? __pbn__OtcInstanceId;

    [global::ProtoBuf.ProtoMember(1, Name = @"subscribe")]
    [global::System.ComponentModel.DefaultValue(true)]
    public bool Subscribe
    {
      // Same fallback as the other subscription class: a missing flag reads true.
      get => __pbn__Subscribe ?? true;
      set => __pbn__Subscribe = value;
    }
    public bool ShouldSerializeSubscribe() => __pbn__Subscribe != null;
    public void ResetSubscribe() => __pbn__Subscribe = null;

    [global::ProtoBuf.ProtoMember(2, Name = @"otc_instance_id")]
    public uint OtcInstanceId
    {
      get => __pbn__OtcInstanceId ?? default(uint);
      // Same presence rule as every other OtcInstanceId in this namespace.
      set => __pbn__OtcInstanceId = value;
    }
    public bool ShouldSerializeOtcInstanceId() => __pbn__OtcInstanceId != null;
    public void ResetOtcInstanceId() => __pbn__OtcInstanceId = null;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
