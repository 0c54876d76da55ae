/*
 * Protobuf request with a required contract id and a repeated list of contributor id strings.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::System.Collections.Generic;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class GetContractParameters : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"contract_id", IsRequired = true)]
    public uint ContractId { get; set; }

    /// <summary>
    /// The list is created once and exposed without a setter, so it is never null. Deserialisation
    /// appends to it, and an empty list writes no entries.
    /// </summary>
    private readonly List<string> _contributor_ids = new List<string>();
    [global::ProtoBuf.ProtoMember(2, Name=@"contributor_ids")]
    public List<string> ContributorIds
    {
      get { return _contributor_ids; }
    }

    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

}
