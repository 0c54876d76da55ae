/*
 * Protobuf message with thirteen optional members numbered 1 and 3 to 14; no member uses number 2.
 * Scalar and string members keep a nullable backing field: getters map null to 0, false or "",
 * ShouldSerialize reports whether a value was assigned, and Reset clears it. So an explicit zero
 * is sent, and an unset member is omitted. The contributor list has only a getter, while
 * ClearedFields is a plain settable array with no presence tracking.
 */
namespace MetadataAdmin2
{
  using global::System;
  using global::System.Collections.Generic;
  using global::ProtoBuf;
  using global::System.ComponentModel;

  [global::ProtoBuf.ProtoContract()]
  public class PublishContract : IExtensible
  {
    private IExtension __pbn__extensionData;
    [global::ProtoBuf.ProtoMember(1, Name=@"security_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string SecurityId
    {
      get { return __pbn__SecurityId ?? ""; }
      set { __pbn__SecurityId = value; }
    }
    public bool ShouldSerializeSecurityId() { return this.__pbn__SecurityId != null; }
    public void ResetSecurityId() { this.__pbn__SecurityId = null; }
    private string __pbn__SecurityId;

    /// <summary>
    /// ZigZag encoding maps signed values to unsigned ones before varint encoding, so small
    /// negatives stay short. For example, -1 is written as 1 and 1 as 2, instead of the ten-byte
    /// varint a plain -1 would need.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, Name=@"last_trading_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long LastTradingDate
    {
      get { return __pbn__LastTradingDate ?? default(long); }
      set { __pbn__LastTradingDate = value; }
    }
    /// <summary>
    /// Presence comes only from the nullable backing field. A date of 0 that was assigned is
    /// written, while Reset makes it absent again.
    /// </summary>
    public bool ShouldSerializeLastTradingDate() { return __pbn__LastTradingDate != null; }
    public void ResetLastTradingDate() { this.__pbn__LastTradingDate = default(long?); }
    private long? __pbn__LastTradingDate;

    [global::ProtoBuf.ProtoMember(4, Name=@"source_contract_id")]
    public uint SourceContractId
    {
      get { return __pbn__SourceContractId ?? default(uint); }
      set { __pbn__SourceContractId = value; }
    }
    public bool ShouldSerializeSourceContractId() { return __pbn__SourceContractId != null; }
    public void ResetSourceContractId() { this.__pbn__SourceContractId = default(uint?); }
    private uint? __pbn__SourceContractId;

    /// <summary>
    /// This uses the same ZigZag encoding and presence rule as LastTradingDate, and
    /// LastDeliveryDate below follows them too.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, Name=@"first_notice_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long FirstNoticeDate
    {
      get { return __pbn__FirstNoticeDate ?? default(long); }
      set { __pbn__FirstNoticeDate = value; }
    }
    public bool ShouldSerializeFirstNoticeDate() { return __pbn__FirstNoticeDate != null; }
    public void ResetFirstNoticeDate() { this.__pbn__FirstNoticeDate = default(long?); }
    private long? __pbn__FirstNoticeDate;

    [global::ProtoBuf.ProtoMember(6, Name=@"last_delivery_date", DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    public long LastDeliveryDate
    {
      get { return __pbn__LastDeliveryDate ?? default(long); }
      set { __pbn__LastDeliveryDate = value; }
    }
    public bool ShouldSerializeLastDeliveryDate() { return __pbn__LastDeliveryDate != null; }
    public void ResetLastDeliveryDate() { this.__pbn__LastDeliveryDate = default(long?); }
    private long? __pbn__LastDeliveryDate;

    /// <summary>
    /// The list is readonly and created with the object, so it is never null. An empty list writes
    /// nothing, and deserialisation adds entries to it.
    /// </summary>
    private readonly List<MetadataAdmin2.ContributorParameters> _contributor_parameters = new List<MetadataAdmin2.ContributorParameters>();
    [global::ProtoBuf.ProtoMember(7, Name=@"contributor_parameters")]
    public List<MetadataAdmin2.ContributorParameters> ContributorParameters
    {
      get { return _contributor_parameters; }
    }

    [global::ProtoBuf.ProtoMember(8, Name=@"description")]
    [global::System.ComponentModel.DefaultValue("")]
    public string Description
    {
      get { return __pbn__Description ?? ""; }
      set { __pbn__Description = value; }
    }
    /// <summary>
    /// An explicitly assigned empty description counts as present and is written; only null counts
    /// as unset.
    /// </summary>
    public bool ShouldSerializeDescription() { return this.__pbn__Description != null; }
    public void ResetDescription() { this.__pbn__Description = null; }
    private string __pbn__Description;

    [global::ProtoBuf.ProtoMember(9, Name=@"preview")]
    public bool Preview
    {
      get { return __pbn__Preview ?? default(bool); }
      set { __pbn__Preview = value; }
    }
    /// <summary>
    /// Preview set to false is still written, so an explicit false and an omitted flag differ only
    /// by field presence.
    /// </summary>
    public bool ShouldSerializePreview() { return __pbn__Preview != null; }
    public void ResetPreview() { this.__pbn__Preview = default(bool?); }
    private bool? __pbn__Preview;

    [global::ProtoBuf.ProtoMember(10, Name=@"previous_contract_id")]
    public uint PreviousContractId
    {
      get { return __pbn__PreviousContractId ?? default(uint); }
      set { __pbn__PreviousContractId = value; }
    }
    public bool ShouldSerializePreviousContractId() { return __pbn__PreviousContractId != null; }
    public void ResetPreviousContractId() { this.__pbn__PreviousContractId = default(uint?); }
    private uint? __pbn__PreviousContractId;

    /// <summary>
    /// Unlike the other scalars, this array has no backing field or ShouldSerialize method. It
    /// starts null, and when it is null or empty it adds nothing to the output.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, Name=@"cleared_fields")]
    public uint[] ClearedFields { get; set; }

    /// <summary>
    /// Fields 12 to 14 repeat the nullable-backing pattern, matching the two ids in
    /// ConversionMetadata but under different field numbers.
    /// </summary>
    [global::ProtoBuf.ProtoMember(12, Name=@"currency_rate_contract_id")]
    public uint CurrencyRateContractId
    {
      get { return __pbn__CurrencyRateContractId ?? default(uint); }
      set { __pbn__CurrencyRateContractId = value; }
    }
    public bool ShouldSerializeCurrencyRateContractId() { return __pbn__CurrencyRateContractId != null; }
    public void ResetCurrencyRateContractId() { this.__pbn__CurrencyRateContractId = default(uint?); }
    private uint? __pbn__CurrencyRateContractId;

    [global::ProtoBuf.ProtoMember(13, Name=@"currency_hedge_contract_id")]
    public uint CurrencyHedgeContractId
    {
      get { return __pbn__CurrencyHedgeContractId ?? default(uint); }
      set { __pbn__CurrencyHedgeContractId = value; }
    }
    public bool ShouldSerializeCurrencyHedgeContractId() { return __pbn__CurrencyHedgeContractId != null; }
    public void ResetCurrencyHedgeContractId() { this.__pbn__CurrencyHedgeContractId = default(uint?); }
    private uint? __pbn__CurrencyHedgeContractId;

    [global::ProtoBuf.ProtoMember(14, Name=@"hedge_with_contract_id")]
    public uint HedgeWithContractId
    {
      get { return __pbn__HedgeWithContractId ?? default(uint); }
      set { __pbn__HedgeWithContractId = value; }
    }
    public bool ShouldSerializeHedgeWithContractId() { return __pbn__HedgeWithContractId != null; }
    public void ResetHedgeWithContractId() { this.__pbn__HedgeWithContractId = default(uint?); }
    private uint? __pbn__HedgeWithContractId;

    /// <summary>
    /// Unknown fields from the stream are stored here, so a message that is read and re-sent keeps
    /// data this class does not declare.
    /// </summary>
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
  }
}
