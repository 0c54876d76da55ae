/*
 * Protobuf reply carrying an optional numeric contract id and an optional symbol id string. Both
 * keep nullable backing fields. A caller can therefore tell a reply that set contract_id to 0 from
 * one that left it out by calling ShouldSerializeContractId.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class PublishContractResult : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"contract_id")]
    public uint ContractId
    {
      get { return __pbn__ContractId ?? default(uint); }
      set { __pbn__ContractId = value; }
    }
    public bool ShouldSerializeContractId() { return __pbn__ContractId != null; }
    public void ResetContractId() { this.__pbn__ContractId = default(uint?); }
    private uint? __pbn__ContractId;

    [global::ProtoBuf.ProtoMember(2, Name=@"symbol_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string SymbolId
    {
      get { return __pbn__SymbolId ?? ""; }
      set { __pbn__SymbolId = value; }
    }
    /// <summary>
    /// This returns true for an assigned empty string, which the getter alone cannot show because
    /// it maps null to "".
    /// </summary>
    public bool ShouldSerializeSymbolId() { return this.__pbn__SymbolId != null; }
    public void ResetSymbolId() { this.__pbn__SymbolId = null; }
    private string __pbn__SymbolId;

    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }

}
