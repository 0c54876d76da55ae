/*
 * Protobuf message defining one leg of a strategy: the contract and node it refers to, its
 * quantity ratio, price ratio, price offset, covering price and option delta. Optional doubles
 * keep presence in nullable backing fields and read as 0.0 when unset, while the Quarevia.Decimal
 * fields are plain properties with no separate presence flag.
 */
using Quarevia;
using ProtoBuf;
using System;

#nullable disable
namespace StrategyDefinition2
{
  [ProtoContract]
  public class LegDefinition :
    global::ProtoBuf.IExtensible
  {
    private ProtoBuf.IExtension __pbn__extensionData;
    private double? __pbn__DoubleQtyRatio;
    private double? __pbn__PriceRatio;
    private double? __pbn__PriceOffset;
    private double? __pbn__CoveringPrice;

    IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    {
      return Extensible.GetExtensionObject(ref this.__pbn__extensionData, createIfMissing);
    }

    /// <summary>
    /// Both ids are required, so protobuf-net writes them even when they are 0.
    /// </summary>
    [ProtoMember(1, Name = "contract_id", IsRequired = true)]
    public uint ContractId { get; set; }

    [ProtoMember(2, Name = "node_index", IsRequired = true)]
    public uint NodeIndex { get; set; }

    /// <summary>
    /// Marked Obsolete, so using it draws compiler warnings, but it keeps tag 3 and is still read
    /// and written alongside QtyRatio at tag 8; nothing keeps the two in step.
    /// </summary>
    [ProtoMember(3, IsRequired = false, Name = "double_qty_ratio")]
    [Obsolete]
    public double DoubleQtyRatio
    {
      get => this.__pbn__DoubleQtyRatio ?? 0.0;
      set => this.__pbn__DoubleQtyRatio = new double?(value);
    }

    public bool ShouldSerializeDoubleQtyRatio() => this.__pbn__DoubleQtyRatio.HasValue;

    public void ResetDoubleQtyRatio() => this.__pbn__DoubleQtyRatio = new double?();

    [ProtoMember(8, IsRequired = false, Name = "qty_ratio")]
    public Quarevia.Decimal QtyRatio { get; set; }

    /// <summary>
    /// Unset reads as 0.0, which is also an ordinary number, so test ShouldSerializePriceRatio to
    /// tell a missing ratio from an explicit 0.
    /// </summary>
    [ProtoMember(4, IsRequired = false, Name = "price_ratio")]
    public double PriceRatio
    {
      get => this.__pbn__PriceRatio ?? 0.0;
      set => this.__pbn__PriceRatio = new double?(value);
    }

    public bool ShouldSerializePriceRatio() => this.__pbn__PriceRatio.HasValue;

    public void ResetPriceRatio() => this.__pbn__PriceRatio = new double?();

    [ProtoMember(5, IsRequired = false, Name = "price_offset")]
    public double PriceOffset
    {
      get => this.__pbn__PriceOffset ?? 0.0;
      set => this.__pbn__PriceOffset = new double?(value);
    }

    public bool ShouldSerializePriceOffset() => this.__pbn__PriceOffset.HasValue;

    public void ResetPriceOffset() => this.__pbn__PriceOffset = new double?();

    [ProtoMember(6, IsRequired = false, Name = "covering_price")]
    public double CoveringPrice
    {
      get => this.__pbn__CoveringPrice ?? 0.0;
      set => this.__pbn__CoveringPrice = new double?(value);
    }

    public bool ShouldSerializeCoveringPrice() => this.__pbn__CoveringPrice.HasValue;

    public void ResetCoveringPrice() => this.__pbn__CoveringPrice = new double?();

    [ProtoMember(7, IsRequired = false, Name = "option_delta")]
    public Quarevia.Decimal OptionDelta { get; set; }
  }
}
