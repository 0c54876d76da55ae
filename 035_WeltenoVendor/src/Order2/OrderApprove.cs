/*
 * Defines protobuf-net message contracts for order handling: approving or rejecting an order,
 * filling a care order with per-leg fills and an optional opposite side, asking for an order's
 * status, and describing leg allocations and external accounts. Most scalar fields sit on a
 * nullable backing field with paired ShouldSerialize and Reset methods. As a result, a field that
 * was never assigned reads as its type's default and is left off the wire, while an explicitly
 * assigned default is still sent. Signed ids use zigzag varints, and quantities use the Quarevia
 * Decimal type. Repeated members are get-only lists created up front, and wire fields with no
 * member are kept in each class's extension slot.
 */
using ProtoBuf;
using System.Collections.Generic;
using Quarevia;
using Decimal = Quarevia.Decimal;

namespace Order2
{
  [ProtoContract()]
  public class LegAllocation : IExtensible
  {
    /// <summary>
    /// Stores wire fields this class has no member for so they survive a read and rewrite; the slot
    /// is created only when createIfMissing is true.
    /// </summary>
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// An unset id reads as 0, so use ShouldSerializeContractId to tell a missing contract id from
    /// an explicit 0.
    /// </summary>
    [ProtoMember(1, Name = @"contract_id")]
    public uint ContractId
    {
      get => __pbn__ContractId ?? default(uint);
      set => __pbn__ContractId = value;
    }
    public bool ShouldSerializeContractId() => __pbn__ContractId != null;
    public void ResetContractId() => __pbn__ContractId = null;
    private uint? __pbn__ContractId;

    /// <summary>
    /// Unlike the scalar fields around it, this has no ShouldSerialize or Reset pair.
    /// </summary>
    [ProtoMember(2, Name = @"qty")]
    public Decimal Qty { get; set; }

    /// <summary>
    /// Doubles go on the wire as 64-bit fixed values; an unset price reads 0.0 and is omitted,
    /// whereas an assigned 0.0 is written.
    /// </summary>
    [ProtoMember(3, Name = @"price")]
    public double Price
    {
      get => __pbn__Price ?? default(double);
      set => __pbn__Price = value;
    }
    public bool ShouldSerializePrice() => __pbn__Price != null;
    public void ResetPrice() => __pbn__Price = null;
    private double? __pbn__Price;

    /// <summary>
    /// Kept as a raw uint with no enum in this file; unset reads as 0.
    /// </summary>
    [ProtoMember(4, Name = @"side")]
    public uint Side
    {
      get => __pbn__Side ?? default(uint);
      set => __pbn__Side = value;
    }
    
    public bool ShouldSerializeSide() => __pbn__Side != null;
    public void ResetSide() => __pbn__Side = null;
    private uint? __pbn__Side;

    /// <summary>
    /// ZigZag maps signed values to small unsigned varints (0 to 0, -1 to 1, 1 to 2, -2 to 3), so
    /// negative ids stay short; both ends must use this format for tag 5 or the value decodes
    /// differently.
    /// </summary>
    [ProtoMember(5, Name = @"leg_alloc_id", DataFormat = DataFormat.ZigZag)]
    public long LegAllocId
    {
      get => __pbn__LegAllocId ?? default(long);
      set => __pbn__LegAllocId = value;
    }
    public bool ShouldSerializeLegAllocId() => __pbn__LegAllocId != null;
    public void ResetLegAllocId() => __pbn__LegAllocId = null;
    private long? __pbn__LegAllocId;

    /// <summary>
    /// Unset reads as "", but only an assigned value, even "", makes ShouldSerializeTradeMatchId
    /// true.
    /// </summary>
    [ProtoMember(6, Name = @"trade_match_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string TradeMatchId
    {
      get => __pbn__TradeMatchId ?? "";
      set => __pbn__TradeMatchId = value;
    }
    public bool ShouldSerializeTradeMatchId() => __pbn__TradeMatchId != null;
    public void ResetTradeMatchId() => __pbn__TradeMatchId = null;
    private string __pbn__TradeMatchId;
  }

  /// <summary>
  /// All four members are optional strings that read as "" when unset, so test the ShouldSerialize
  /// methods to learn which ones the sender actually supplied.
  /// </summary>
  [ProtoContract()]
  public class ExternalAccount : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"external_account_number")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ExternalAccountNumber
    {
      get => __pbn__ExternalAccountNumber ?? "";
      set => __pbn__ExternalAccountNumber = value;
    }
    public bool ShouldSerializeExternalAccountNumber() => __pbn__ExternalAccountNumber != null;
    public void ResetExternalAccountNumber() => __pbn__ExternalAccountNumber = null;
    private string __pbn__ExternalAccountNumber;

    [ProtoMember(2, Name = @"account_type")]
    [global::System.ComponentModel.DefaultValue("")]
    public string AccountType
    {
      get => __pbn__AccountType ?? "";
      set => __pbn__AccountType = value;
    }
    public bool ShouldSerializeAccountType() => __pbn__AccountType != null;
    public void ResetAccountType() => __pbn__AccountType = null;
    private string __pbn__AccountType;

    [ProtoMember(3, Name = @"account_origin")]
    [global::System.ComponentModel.DefaultValue("")]
    public string AccountOrigin
    {
      get => __pbn__AccountOrigin ?? "";
      set => __pbn__AccountOrigin = value;
    }
    public bool ShouldSerializeAccountOrigin() => __pbn__AccountOrigin != null;
    public void ResetAccountOrigin() => __pbn__AccountOrigin = null;
    private string __pbn__AccountOrigin;

    [ProtoMember(4, Name = @"give_up_member_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string GiveUpMemberId
    {
      get => __pbn__GiveUpMemberId ?? "";
      set => __pbn__GiveUpMemberId = value;
    }
    public bool ShouldSerializeGiveUpMemberId() => __pbn__GiveUpMemberId != null;
    public void ResetGiveUpMemberId() => __pbn__GiveUpMemberId = null;
    private string __pbn__GiveUpMemberId;
  }

  [ProtoContract()]
  public class ApproveOrder : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Values that the uint action field at tag 3 is compared against; because its getter yields 0
    /// when unset, a message with no action reads as ApproveOrderActionApprove, and only
    /// ShouldSerializeaction tells an omitted action from an explicit approve.
    /// </summary>
    [ProtoContract()]
    public enum Action
    {
      [ProtoEnum(Name = @"APPROVE_ORDER_ACTION_APPROVE")]
      ApproveOrderActionApprove = 0,
      [ProtoEnum(Name = @"APPROVE_ORDER_ACTION_REJECT")]
      ApproveOrderActionReject = 1,
    }

    [ProtoMember(1, Name = @"order_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string OrderId
    {
      get => __pbn__OrderId ?? "";
      set => __pbn__OrderId = value;
    }
    public bool ShouldSerializeOrderId() => __pbn__OrderId != null;
    public void ResetOrderId() => __pbn__OrderId = null;
    private string __pbn__OrderId;

    /// <summary>
    /// ZigZag-encoded like the other signed account ids in this file, so a negative id takes few
    /// bytes.
    /// </summary>
    [ProtoMember(2, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;
    private int? __pbn__AccountId;

    [ProtoMember(3)]
    public uint action
    {
      get => __pbn__action ?? default(uint);
      set => __pbn__action = value;
    }
    /// <summary>
    /// The lowercase "action" in these method names must match the property name exactly, since
    /// protobuf-net looks up these helpers by prefix plus member name.
    /// </summary>
    public bool ShouldSerializeaction() => __pbn__action != null;
    public void Resetaction() => __pbn__action = null;
    private uint? __pbn__action;

    /// <summary>
    /// WellKnown writes the DateTime as a google.protobuf.Timestamp; being nullable, an unset time
    /// is simply not written.
    /// </summary>
    [ProtoMember(4, Name = @"when_utc_timestamp", DataFormat = DataFormat.WellKnown)]
    public global::System.DateTime? WhenUtcTimestamp { get; set; }

    [ProtoMember(5, Name = @"side_allocation")]
    public Order2.SideAllocation SideAllocation { get; set; }

    /// <summary>
    /// Get-only and never null; incoming attributes are appended, and an empty list writes nothing.
    /// </summary>
    [ProtoMember(6, Name = @"extra_attributes")]
    public List<Shared1.NamedValue> ExtraAttributes { get; } = new List<Shared1.NamedValue>();

  }

  [ProtoContract()]
  public class FillCareOrder : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"exec_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ExecId
    {
      get => __pbn__ExecId ?? "";
      set => __pbn__ExecId = value;
    }
    public bool ShouldSerializeExecId() => __pbn__ExecId != null;
    public void ResetExecId() => __pbn__ExecId = null;
    private string __pbn__ExecId;

    [ProtoMember(2, Name = @"fill_care_order_request_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string FillCareOrderRequestId
    {
      get => __pbn__FillCareOrderRequestId ?? "";
      set => __pbn__FillCareOrderRequestId = value;
    }
    public bool ShouldSerializeFillCareOrderRequestId() => __pbn__FillCareOrderRequestId != null;
    public void ResetFillCareOrderRequestId() => __pbn__FillCareOrderRequestId = null;
    private string __pbn__FillCareOrderRequestId;

    [ProtoMember(3, Name = @"fill_price")]
    public double FillPrice
    {
      get => __pbn__FillPrice ?? default(double);
      set => __pbn__FillPrice = value;
    }
    public bool ShouldSerializeFillPrice() => __pbn__FillPrice != null;
    public void ResetFillPrice() => __pbn__FillPrice = null;
    private double? __pbn__FillPrice;

    /// <summary>
    /// Quantity uses the aliased Quarevia Decimal, while the price beside it is a double.
    /// </summary>
    [ProtoMember(4, Name = @"fill_qty")]
    public Decimal FillQty { get; set; }

    [ProtoMember(5, Name = @"order_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string OrderId
    {
      get => __pbn__OrderId ?? "";
      set => __pbn__OrderId = value;
    }
    public bool ShouldSerializeOrderId() => __pbn__OrderId != null;
    public void ResetOrderId() => __pbn__OrderId = null;
    private string __pbn__OrderId;

    [ProtoMember(6, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;
    private int? __pbn__AccountId;

    /// <summary>
    /// Declared ahead of tag 7, but the tag number, not the member's position in the class,
    /// identifies the field on the wire.
    /// </summary>
    [ProtoMember(8, Name = @"opposite_side")]
    public Order2.FillCareOppositeSide OppositeSide { get; set; }

    /// <summary>
    /// Uses the same leg type as FillCareOppositeSide.OrderLegs, so per-leg fills on both sides
    /// share one shape.
    /// </summary>
    [ProtoMember(7, Name = @"order_legs")]
    public List<Order2.FillCareOrderLeg> OrderLegs { get; } = new List<Order2.FillCareOrderLeg>();

  }

  [ProtoContract()]
  public class FillCareOrderLeg : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"leg_exec_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string LegExecId
    {
      get => __pbn__LegExecId ?? "";
      set => __pbn__LegExecId = value;
    }
    public bool ShouldSerializeLegExecId() => __pbn__LegExecId != null;
    public void ResetLegExecId() => __pbn__LegExecId = null;
    private string __pbn__LegExecId;

    /// <summary>
    /// An unset index reads as 0, which looks like a real index; check ShouldSerializeNodeIndex
    /// before trusting a 0.
    /// </summary>
    [ProtoMember(2, Name = @"node_index")]
    public uint NodeIndex
    {
      get => __pbn__NodeIndex ?? default(uint);
      set => __pbn__NodeIndex = value;
    }
    public bool ShouldSerializeNodeIndex() => __pbn__NodeIndex != null;
    public void ResetNodeIndex() => __pbn__NodeIndex = null;
    private uint? __pbn__NodeIndex;

    [ProtoMember(3, Name = @"fill_price")]
    public double FillPrice
    {
      get => __pbn__FillPrice ?? default(double);
      set => __pbn__FillPrice = value;
    }
    public bool ShouldSerializeFillPrice() => __pbn__FillPrice != null;
    public void ResetFillPrice() => __pbn__FillPrice = null;
    private double? __pbn__FillPrice;

    [ProtoMember(4, Name = @"fill_qty")]
    public Decimal FillQty { get; set; }

  }

  /// <summary>
  /// Carries its own exec id, order id, account and legs, so the other side of a care-order fill is
  /// described independently of the order in FillCareOrder.
  /// </summary>
  [ProtoContract()]
  public class FillCareOppositeSide : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    [ProtoMember(1, Name = @"exec_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ExecId
    {
      get => __pbn__ExecId ?? "";
      set => __pbn__ExecId = value;
    }
    public bool ShouldSerializeExecId() => __pbn__ExecId != null;
    public void ResetExecId() => __pbn__ExecId = null;
    private string __pbn__ExecId;

    [ProtoMember(2, Name = @"order_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string OrderId
    {
      get => __pbn__OrderId ?? "";
      set => __pbn__OrderId = value;
    }
    public bool ShouldSerializeOrderId() => __pbn__OrderId != null;
    public void ResetOrderId() => __pbn__OrderId = null;
    private string __pbn__OrderId;

    /// <summary>
    /// Unset and false both read as false; only ShouldSerializeCreateNewOrder shows whether the
    /// sender set it.
    /// </summary>
    [ProtoMember(3, Name = @"create_new_order")]
    public bool CreateNewOrder
    {
      get => __pbn__CreateNewOrder ?? default(bool);
      set => __pbn__CreateNewOrder = value;
    }
    public bool ShouldSerializeCreateNewOrder() => __pbn__CreateNewOrder != null;
    public void ResetCreateNewOrder() => __pbn__CreateNewOrder = null;
    private bool? __pbn__CreateNewOrder;

    [ProtoMember(4, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;
    private int? __pbn__AccountId;

    [ProtoMember(5, Name = @"order_legs")]
    public List<Order2.FillCareOrderLeg> OrderLegs { get; } = new List<Order2.FillCareOrderLeg>();

  }

  [ProtoContract()]
  public class OrderStatusRequest : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// Reads as "" when unset, and an explicit "" is still sent because presence follows the
    /// backing field.
    /// </summary>
    [ProtoMember(1, Name = @"chain_order_id")]
    [global::System.ComponentModel.DefaultValue("")]
    public string ChainOrderId
    {
      get => __pbn__ChainOrderId ?? "";
      set => __pbn__ChainOrderId = value;
    }
    public bool ShouldSerializeChainOrderId() => __pbn__ChainOrderId != null;
    public void ResetChainOrderId() => __pbn__ChainOrderId = null;
    private string __pbn__ChainOrderId;

    /// <summary>
    /// ZigZag signed int; an unset account reads 0 and is not written.
    /// </summary>
    [ProtoMember(2, Name = @"account_id", DataFormat = DataFormat.ZigZag)]
    public int AccountId
    {
      get => __pbn__AccountId ?? default(int);
      set => __pbn__AccountId = value;
    }
    public bool ShouldSerializeAccountId() => __pbn__AccountId != null;
    public void ResetAccountId() => __pbn__AccountId = null;
    private int? __pbn__AccountId;
  }

  [ProtoContract()]
  public class OrderStatusReport : IExtensible
  {
    private IExtension __pbn__extensionData;
    IExtension IExtensible.GetExtensionObject(bool createIfMissing)
      => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

    /// <summary>
    /// The report's only member, with no ShouldSerialize or Reset pair.
    /// </summary>
    [ProtoMember(1, Name = @"order_status")]
    public OrderStatus OrderStatus { get; set; }

  }
}
