/*
 * Protobuf request with an optional contract id and a repeated list of contributor id strings. It
 * has the same shape as GetContractParameters, except that the id here is optional.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::System.Collections.Generic;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class UnpublishContract : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"contract_id")]
    public uint ContractId
    {
      get { return __pbn__ContractId ?? default(uint); }
      set { __pbn__ContractId = value; }
    }
    /// <summary>
    /// An unset id is left off the wire, whereas GetContractParameters always writes its required
    /// id.
    /// </summary>
    public bool ShouldSerializeContractId() { return __pbn__ContractId != null; }
    public void ResetContractId() { this.__pbn__ContractId = default(uint?); }
    private uint? __pbn__ContractId;

    /// <summary>
    /// The list is never null; leaving it empty sends no contributor entries.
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
