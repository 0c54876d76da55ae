/*
 * Wire message wrapping one optional ContractMetadata value as protobuf field 1, and keeping any
 * unrecognised fields read from the stream so they can be written back out.
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;


  [global::ProtoBuf.ProtoContract()]
  public class ContractMetadataReport: IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"contract_metadata")]
    public global::Metadata2.ContractMetadata ContractMetadata { get; set; }
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
