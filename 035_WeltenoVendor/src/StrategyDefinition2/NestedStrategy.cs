/*
 * Protobuf message placing a whole StrategyDefinition inside another strategy, with an optional
 * contract id, quantity ratio and price ratio. The optional scalars keep presence in nullable
 * backing fields and are written only when set.
 */
using Quarevia;
using ProtoBuf;
using System;

#nullable disable
namespace StrategyDefinition2
{
  [ProtoContract]
  public class NestedStrategy :
    global::ProtoBuf.IExtensible
  {
    private ProtoBuf.IExtension __pbn__extensionData;
    private uint? __pbn__ContractId;
    private double? __pbn__DoubleQtyRatio;
    private double? __pbn__PriceRatio;

    IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
      return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Required; it has no presence flag, so the caller must assign it before writing.
    /// </summary>
    [ProtoMember(1, Name = "definition", IsRequired = true)]
    public StrategyDefinition Definition { get; set; }

    /// <summary>
    /// Declared before tag 2 but numbered 4; tag numbers, not declaration order, identify the
    /// field.
    /// </summary>
    [ProtoMember(4, IsRequired = false, Name = "contract_id", DataFormat = DataFormat.TwosComplement)]
    public uint ContractId
    {
      get => this.__pbn__ContractId ?? 0U;
      set => this.__pbn__ContractId = new uint?(value);
    }

    public bool ShouldSerializeContractId() => this.__pbn__ContractId.HasValue;

    public void ResetContractId() => this.__pbn__ContractId = new uint?();

    /// <summary>
    /// Obsolete, yet still mapped to tag 2, so old and new ratio fields can both arrive; nothing
    /// here keeps them in step with QtyRatio.
    /// </summary>
    [ProtoMember(2, IsRequired = false, Name = "double_qty_ratio")]
    [Obsolete]
    public double DoubleQtyRatio
    {
      get => this.__pbn__DoubleQtyRatio ?? 0.0;
      set => this.__pbn__DoubleQtyRatio = new double?(value);
    }

    public bool ShouldSerializeDoubleQtyRatio() => this.__pbn__DoubleQtyRatio.HasValue;

    public void ResetDoubleQtyRatio() => this.__pbn__DoubleQtyRatio = new double?();

    [ProtoMember(5, IsRequired = false, Name = "qty_ratio")]
    public Quarevia.Decimal QtyRatio { get; set; }

    [ProtoMember(3, IsRequired = false, Name = "price_ratio")]
    public double PriceRatio
    {
      get => this.__pbn__PriceRatio ?? 0.0;
      set => this.__pbn__PriceRatio = new double?(value);
    }

    public bool ShouldSerializePriceRatio() => this.__pbn__PriceRatio.HasValue;

    public void ResetPriceRatio() => this.__pbn__PriceRatio = new double?();
  }
}
