/*
 * Protobuf message pairing a ContractMetadata value marked required (field 1) with an optional
 * deleted flag (field 2).
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;
  using global::System.ComponentModel;

  [global::ProtoBuf.ProtoContract()]
  public class SymbolResolutionReport : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_metadata")]
    public global::Metadata2.ContractMetadata ContractMetadata { get; set; }

    [global::ProtoBuf.ProtoMember(2, Name=@"deleted")]
    public bool Deleted
    {
      get { return __pbn__Deleted ?? default(bool); }
      set { __pbn__Deleted = value; }
    }
    /// <summary>
    /// A flag assigned false is still sent. Only a reset or never-set flag is omitted, and readers
    /// then see false from the getter.
    /// </summary>
    public bool ShouldSerializeDeleted() { return __pbn__Deleted != null; }
    public void ResetDeleted() { this.__pbn__Deleted = default(bool?); }
    private bool? __pbn__Deleted;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
