/*
 * Protobuf message carrying a single contract_id as field 1.
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class ContractMetadataRequest: IExtensible
  {
    private IExtension __pbn__extensionData;
    /// <summary>
    /// IsRequired makes protobuf-net write this value even when it is 0, so a zero id still goes on
    /// the wire.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true, Name=@"contract_id")]
    public uint ContractId { get; set; }

    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
