/*
 * Protobuf message with no declared fields. Any fields present when it is read are held in the
 * extension store and written back out.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class UnpublishContractResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

}
