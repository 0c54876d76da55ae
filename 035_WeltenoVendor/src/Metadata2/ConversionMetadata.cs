/*
 * Protobuf message with two optional contract ids. Each id is held in a nullable backing field.
 * The public getter turns null into 0, ShouldSerialize reports whether a value was assigned, and
 * Reset returns the field to unset. As a result, an id explicitly set to 0 is sent, while one that
 * was never set is left off the wire.
 */
namespace Metadata2
{
  using global::System;
  using global::ProtoBuf;

  [global::ProtoBuf.ProtoContract()]
  public class ConversionMetadata : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"currency_rate_contract_id")]
    public uint CurrencyRateContractId
    {
      get { return __pbn__CurrencyRateContractId ?? default(uint); }
      set { __pbn__CurrencyRateContractId = value; }
    }
    public bool ShouldSerializeCurrencyRateContractId() { return __pbn__CurrencyRateContractId != null; }
    public void ResetCurrencyRateContractId() { this.__pbn__CurrencyRateContractId = default(uint?); }
    private uint? __pbn__CurrencyRateContractId;

    [global::ProtoBuf.ProtoMember(2, Name=@"currency_hedge_contract_id")]
    public uint CurrencyHedgeContractId
    {
      get { return __pbn__CurrencyHedgeContractId ?? default(uint); }
      set { __pbn__CurrencyHedgeContractId = value; }
    }
    public bool ShouldSerializeCurrencyHedgeContractId() { return __pbn__CurrencyHedgeContractId != null; }
    public void ResetCurrencyHedgeContractId() { this.__pbn__CurrencyHedgeContractId = default(uint?); }
    private uint? __pbn__CurrencyHedgeContractId;

    /// <summary>
    /// Holds unknown fields met while reading; the store is created on demand only when
    /// createIfMissing is true.
    /// </summary>
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
