/*
 * Defines the exchange metadata messages. An ExchangeMetadataRequest with no declared fields is
 * answered by an ExchangeMetadataReport holding a repeated list of ExchangeMetadata entries. Each
 * entry keeps its optional fields in nullable backing slots with ShouldSerialize and Reset pairs.
 * The entry also nests a ContributorType enum alongside a uint contributor_type property, so enum
 * values have to be cast to be stored there.
 */
using System.Collections.Generic;
using System.ComponentModel;
using global::ProtoBuf;
namespace Metadata2
{
  [global::ProtoBuf.ProtoContract()]
  public class ExchangeMetadataRequest : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Even with no declared fields, the extension slot lets any fields a sender includes be kept
    /// and sent again instead of being dropped.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

  [global::ProtoBuf.ProtoContract()]
  public class ExchangeMetadataReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Created with the object and filled in place; each ExchangeMetadata is its own tag-1 message,
    /// and an empty list writes nothing.
    /// </summary>
    private readonly global::System.Collections.Generic.List<ExchangeMetadata> _exchangeMetadatas = new global::System.Collections.Generic.List<ExchangeMetadata>();
    [global::ProtoBuf.ProtoMember(1, Name = "exchange_metadata")]
    public global::System.Collections.Generic.List<ExchangeMetadata> ExchangeMetadatas => _exchangeMetadatas;

  }

  [global::ProtoBuf.ProtoContract()]
  public class ExchangeMetadata : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private int? __pbn__ExchangeId;
    /// <summary>
    /// ZigZag encoding, so -1 goes out as 1 and 1 as 2. Unset reads as 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = "exchange_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int ExchangeId
    {
      get => __pbn__ExchangeId ?? default(int);
      set => __pbn__ExchangeId = value;
    }
    /// <summary>Gets whether the value for ExchangeId is set</summary>
    public bool ShouldSerializeExchangeId() => __pbn__ExchangeId != null;
    /// <summary>Resets the value of ExchangeId</summary>
    public void ResetExchangeId() => __pbn__ExchangeId = null;

    private uint? __pbn__contributor_type;
    /// <summary>
    /// No Name is given, so the member name contributor_type becomes the field name. The
    /// ShouldSerialize and Reset methods are matched by name, so renaming the property requires
    /// renaming ShouldSerializecontributor_type and Resetcontributor_type with it, or the unset
    /// check stops applying.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2)]
    public uint contributor_type
    {
      // Stored as uint, so a ContributorType value must be cast: for example,
      // (uint)ContributorType.ContributorTypeOtcStyle gives 2. Values outside 0 to 3 are accepted
      // as well, and an unset field reads as 0.
      get => __pbn__contributor_type ?? default(uint);
      set => __pbn__contributor_type = value;
    }
    /// <summary>Gets whether the value for contributor_type is set</summary>
    public bool ShouldSerializecontributor_type() => __pbn__contributor_type != null;
    /// <summary>Resets the value of contributor_type</summary>
    public void Resetcontributor_type() => __pbn__contributor_type = null;

    private string __pbn__Abbreviation;
    /// <summary>
    /// An unset Abbreviation reads as an empty string, and assigning null unsets it again.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = "abbreviation")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Abbreviation
    {
      get => __pbn__Abbreviation ?? "";
      set => __pbn__Abbreviation = value;
    }
    /// <summary>Gets whether the value for Abbreviation is set</summary>
    public bool ShouldSerializeAbbreviation() => __pbn__Abbreviation != null;
    /// <summary>Resets the value of Abbreviation</summary>
    public void ResetAbbreviation() => __pbn__Abbreviation = null;

    private string __pbn__Name;
    [global::ProtoBuf.ProtoMember(4, Name = "name")]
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
    [global::ProtoBuf.ProtoMember(5, Name = "description")]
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

    private bool? __pbn__Deleted;
    /// <summary>
    /// Unset reads as false; ShouldSerializeDeleted separates that from an explicit false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, Name = "deleted")]
    public bool Deleted
    {
      get => __pbn__Deleted ?? default(bool);
      set => __pbn__Deleted = value;
    }
    /// <summary>Gets whether the value for Deleted is set</summary>
    public bool ShouldSerializeDeleted() => __pbn__Deleted != null;
    /// <summary>Resets the value of Deleted</summary>
    public void ResetDeleted() => __pbn__Deleted = null;

    /// <summary>
    /// Enum values travel as their numbers, while the ProtoEnum names are used for text and schema
    /// forms. New members need fresh numbers, and changing an existing number changes what peers
    /// decode.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ContributorType
    {
            
      /// <summary>
      /// Zero is also what the uint property returns when unset, so an unset contributor_type cast
      /// to this enum reads as ContributorTypeUndefined.
      /// </summary>
      [global::ProtoBuf.ProtoEnum(Name = "CONTRIBUTOR_TYPE_UNDEFINED")]
      ContributorTypeUndefined = 0,
            
      [global::ProtoBuf.ProtoEnum(Name = "CONTRIBUTOR_TYPE_US_EQUITY_STYLE")]
      ContributorTypeUsEquityStyle = 1,
            
      [global::ProtoBuf.ProtoEnum(Name = "CONTRIBUTOR_TYPE_OTC_STYLE")]
      ContributorTypeOtcStyle = 2,
            
      [global::ProtoBuf.ProtoEnum(Name = "CONTRIBUTOR_TYPE_CLUSTER_STYLE")]
      ContributorTypeClusterStyle = 3,
    }

  }

}
