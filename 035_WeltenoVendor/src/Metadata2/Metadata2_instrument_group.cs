/*
 * Defines an InstrumentGroupRequest that names one group by a required string id, answered by an
 * InstrumentGroupReport listing InstrumentGroupItem entries. Each item has required id, name and
 * description strings plus optional fields in nullable backing slots. For those, null means absent
 * and the public getter returns an empty string, 0 or false instead. An item can nest a
 * ContractMetadata message, and the extension slot on every class keeps undeclared fields across a
 * round trip.
 */
using System.Collections.Generic;
using System.ComponentModel;
using global::ProtoBuf;
namespace Metadata2
{
  [global::ProtoBuf.ProtoContract()]
  public class InstrumentGroupRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Required and backed by a plain auto-property, so the value is written as given and a new
    /// request holds null here until InstrumentGroupId is assigned.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = "instrument_group_id")]
    public string InstrumentGroupId { get; set; }
  }

  [global::ProtoBuf.ProtoContract()]
  public class InstrumentGroupReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Readonly and never null; decoded items are appended in wire order, so reusing an instance
    /// for a second decode adds to the earlier items.
    /// </summary>
    private readonly global::System.Collections.Generic.List<InstrumentGroupItem> _instruments = new global::System.Collections.Generic.List<InstrumentGroupItem>();
    [global::ProtoBuf.ProtoMember(1, Name = "instruments")]
    public global::System.Collections.Generic.List<InstrumentGroupItem> Instruments => _instruments;

  }

  [global::ProtoBuf.ProtoContract()]
  public class InstrumentGroupItem : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Required strings with no backing field: unlike the optional strings below, an unassigned Id,
    /// Name or Description reads as null, not as an empty string.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = "id")]
    public string Id { get; set; }

    [global::ProtoBuf.ProtoMember(2, IsRequired = true, Name = "name")]
    public string Name { get; set; }

    [global::ProtoBuf.ProtoMember(3, IsRequired = true, Name = "description")]
    public string Description { get; set; }

    private string __pbn__CfiCode;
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

    /// <summary>
    /// A nested message with no ShouldSerialize pair: null means absent and nothing is written for
    /// tag 6. Assigning an instance makes it present, even if all of its own fields are unset.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, Name = "contract_metadata")]
    public ContractMetadata ContractMetadata { get; set; }

    private bool? __pbn__Deleted;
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
    /// A signed long sent ZigZag, so -1 is encoded as 1 in one byte. Unset reads as 0 and is not
    /// written.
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

    private string __pbn__MaturityMonthYear;
    /// <summary>
    /// The string is stored and returned as given; no format is checked here, and unset reads as an
    /// empty string.
    /// </summary>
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
    /// <summary>
    /// Unset reads as an empty string; ShouldSerializeInstrumentGroupName tells that apart from an
    /// explicitly empty name.
    /// </summary>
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

    private bool? __pbn__Reserved1;
    /// <summary>
    /// Tag 5 sits between CfiCode (4) and ContractMetadata (6) on the wire, whatever its position
    /// in the class.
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

    private string __pbn__Reserved2;
    /// <summary>
    /// Tag 11, the highest in this class. It is optional like the other strings: null means absent
    /// and the getter returns an empty string.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, Name = "reserved2")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Reserved2
    {
      get => __pbn__Reserved2 ?? "";
      set => __pbn__Reserved2 = value;
    }
    /// <summary>Gets whether the value for Reserved2 is set</summary>
    public bool ShouldSerializeReserved2() => __pbn__Reserved2 != null;
    /// <summary>Resets the value of Reserved2</summary>
    public void ResetReserved2() => __pbn__Reserved2 = null;

  }

}
