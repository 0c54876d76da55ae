/*
 * Protobuf result pairing a required contract id with a repeated list of ContributorParameters
 * entries, the same list shape PublishContract carries as field 7.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::System.Collections.Generic;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class GetContractParametersResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"contract_id", IsRequired = true)]
    public uint ContractId { get; set; }

    /// <summary>
    /// The list has only a getter and is never null. Callers add entries to it, and each entry is
    /// encoded as its own field-2 record.
    /// </summary>
    private readonly List<MetadataAdmin2.ContributorParameters> _contributor_parameters = new List<MetadataAdmin2.ContributorParameters>();
    [global::ProtoBuf.ProtoMember(2, Name=@"contributor_parameters")]
    public List<MetadataAdmin2.ContributorParameters> ContributorParameters
    {
      get { return _contributor_parameters; }
    }

    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

}
