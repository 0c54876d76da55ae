/*
 * Defines the market state metadata messages. A MarketStateMetadataRequest names a group by a
 * required signed id, and the MarketStateMetadataReport answer holds MarketStateAttributeMetadata
 * entries. Each attribute in turn nests its own list of MarketStateValueMetadata, so the data
 * forms a tree of report, attributes and values, with a Deleted flag on every attribute and value.
 * Optional fields use nullable backing slots, so absent reads as empty, 0 or false but stays
 * distinguishable through ShouldSerialize.
 */
using System.Collections.Generic;
using System.ComponentModel;
using global::ProtoBuf;
namespace Metadata2
{
  [global::ProtoBuf.ProtoContract()]
  public class MarketStateMetadataRequest : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Required and ZigZag encoded: the value is written even when it is 0, and a negative id such
    /// as -3 goes out as 5.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name = "market_state_group_id", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public int MarketStateGroupId { get; set; }
  }

  [global::ProtoBuf.ProtoContract()]
  public class MarketStateMetadataReport : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Readonly list filled in place; each attribute arrives as its own tag-1 message carrying its
    /// nested values.
    /// </summary>
    private readonly global::System.Collections.Generic.List<MarketStateAttributeMetadata> _marketStateAttributeMetadatas = new global::System.Collections.Generic.List<MarketStateAttributeMetadata>();
    [global::ProtoBuf.ProtoMember(1, Name = "market_state_attribute_metadata")]
    public global::System.Collections.Generic.List<MarketStateAttributeMetadata> MarketStateAttributeMetadatas => _marketStateAttributeMetadatas;

  }

  [global::ProtoBuf.ProtoContract()]
  public class MarketStateAttributeMetadata : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Declared first but numbered 3; the tag, not the declaration order, identifies it. Each value
    /// entry is a separate tag-3 message, and an attribute with no values writes none.
    /// </summary>
    private readonly global::System.Collections.Generic.List<MarketStateValueMetadata> _valueMetadatas = new global::System.Collections.Generic.List<MarketStateValueMetadata>();
    [global::ProtoBuf.ProtoMember(3, Name = "value_metadata")]
    public global::System.Collections.Generic.List<MarketStateValueMetadata> ValueMetadatas => _valueMetadatas;

    private string __pbn__Name;
    [global::ProtoBuf.ProtoMember(1, Name = "name")]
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

    private uint? __pbn__Level;
    /// <summary>
    /// Unsigned varint; unset reads as 0, and ShouldSerializeLevel separates that from an explicit
    /// level 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, Name = "level")]
    public uint Level
    {
      get => __pbn__Level ?? default(uint);
      set => __pbn__Level = value;
    }
    /// <summary>Gets whether the value for Level is set</summary>
    public bool ShouldSerializeLevel() => __pbn__Level != null;
    /// <summary>Resets the value of Level</summary>
    public void ResetLevel() => __pbn__Level = null;

    private bool? __pbn__Deleted;
    /// <summary>
    /// An attribute's Deleted flag is separate from the flags on its values; nothing here carries
    /// one over to the other.
    /// </summary>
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
  public class MarketStateValueMetadata : global::ProtoBuf.IExtensible
  {
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
      => global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    private string __pbn__Value;
    /// <summary>
    /// A null backing string means Value is absent; the getter returns an empty string, and an
    /// explicitly assigned empty string is still written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, Name = "value")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Value
    {
      get => __pbn__Value ?? "";
      set => __pbn__Value = value;
    }
    /// <summary>Gets whether the value for Value is set</summary>
    public bool ShouldSerializeValue() => __pbn__Value != null;
    /// <summary>Resets the value of Value</summary>
    public void ResetValue() => __pbn__Value = null;

    private string __pbn__Description;
    [global::ProtoBuf.ProtoMember(2, Name = "description")]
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
    /// Unset reads as false, the same as an explicit false, unless ShouldSerializeDeleted is
    /// checked.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name = "deleted")]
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

}
