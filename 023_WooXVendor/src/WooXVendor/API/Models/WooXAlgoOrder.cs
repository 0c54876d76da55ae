/*
 * An algo order read by Newtonsoft.Json, built on WooXOrderBase, with Status and Visible
 * overridden to bind algoStatus and visibleQuantity. The two timestamps arrive as raw longs in
 * internal fields and are converted by WooXUtils.ToDateTime on each read, and Time chooses between
 * them. Child orders are nested instances of this same class held in the internal childOrders
 * array, so a payload can form a tree of algo orders.
 */
using Newtonsoft.Json;
using System;
using WooXVendor.API;
using WooXVendor.API.Models;
using WooXVendor.API.Core;
namespace WooXVendor.API.Models
{
  internal class WooXAlgoOrder : Core.WooXOrderBase, IWooXOrder, Core.IWooXTimedItem, IWooXAlgoOrderInfo
  {
    private string clientOrderId;
    private string orderId;
    private string feeAsset;
    private string orderTag;
    private double? totalFee;
    private double? averagePrice;
    /// <summary>
    /// For these non-nullable flags, a missing reduceOnly, isActivated or isTriggered key leaves
    /// false, so false cannot tell an absent key from an explicit false.
    /// </summary>
    private bool isReduceOnly;
    private WooXOrderStatus? status;
    private double? visible;
    [JsonProperty("timestamp")]
    internal long? timestamp;
    [JsonProperty("triggerTime")]
    internal long? triggerTime;
    private bool isActivated;
    private bool isTriggered;
    private double? triggerPrice;
    private WooXAlgoOrderType? algoType;
    private double? activatedPrice;
    /// <summary>
    /// ChildOrders has no setter, so Newtonsoft.Json puts the nested orders in this internal field.
    /// It stays null when the key is absent.
    /// </summary>
    [JsonProperty("childOrders")]
    internal WooXAlgoOrder[] childOrders;
    private double? extremePrice;
    private double? callbackValue;
    private string rootAlgoOrderId;
    private string tradeId;
    private double? executedPrice;
    private double? executedQuantity;
    private double? fee;
    [JsonProperty("clientOrderId")]
    public string ClientOrderId
    {
      get => clientOrderId;
      set => clientOrderId = value;
    }

    /// <summary>
    /// OrderId is filled from algoOrderId, just as AveragePrice is filled from
    /// averageExecutedPrice.
    /// </summary>
    [JsonProperty("algoOrderId")]
    public string OrderId
    {
      get => orderId;
      set => orderId = value;
    }

    [JsonProperty("feeAsset")]
    public string FeeAsset
    {
      get => feeAsset;
      set => feeAsset = value;
    }

    [JsonProperty("orderTag")]
    public string OrderTag
    {
      get => orderTag;
      set => orderTag = value;
    }

    [JsonProperty("totalFee")]
    public double? TotalFee
    {
      get => totalFee;
      set => totalFee = value;
    }

    [JsonProperty("averageExecutedPrice")]
    public double? AveragePrice
    {
      get => averagePrice;
      set => averagePrice = value;
    }

    [JsonProperty("reduceOnly")]
    public bool IsReduceOnly
    {
      get => isReduceOnly;
      set => isReduceOnly = value;
    }

    [JsonProperty("algoStatus")]
    public override WooXOrderStatus? Status
    {
      get => status;
      set => status = value;
    }

    [JsonProperty("visibleQuantity")]
    public override double? Visible
    {
      get => visible;
      set => visible = value;
    }

    public DateTime? Timestamp
    {
      get => WooXUtils.ToDateTime(timestamp);
    }

    public DateTime? TriggerTime
    {
      get => WooXUtils.ToDateTime(triggerTime);
    }

    /// <summary>
    /// Yields Timestamp when it is not null and TriggerTime otherwise. For example, an order with
    /// no timestamp but with triggerTime set reports its trigger time.
    /// </summary>
    public DateTime? Time
    {
      get => Timestamp ?? Timestamp ?? TriggerTime;
    }

    [JsonProperty("isActivated")]
    public bool IsActivated
    {
      get => isActivated;
      set => isActivated = value;
    }

    [JsonProperty("isTriggered")]
    public bool IsTriggered
    {
      get => isTriggered;
      set => isTriggered = value;
    }

    [JsonProperty("triggerPrice")]
    public double? TriggerPrice
    {
      get => triggerPrice;
      set => triggerPrice = value;
    }

    [JsonProperty("algoType")]
    public WooXAlgoOrderType? AlgoType
    {
      get => algoType;
      set => algoType = value;
    }

    [JsonProperty("activatedPrice")]
    public double? ActivatedPrice
    {
      get => activatedPrice;
      set => activatedPrice = value;
    }

    /// <summary>
    /// Always null for this type, whatever the payload holds. ExecutedQuantity is bound separately.
    /// </summary>
    public double? Executed => null;

    /// <summary>
    /// Returns the childOrders array itself through C# array covariance, without a copy, so callers
    /// see the same elements. Storing an element that is not a WooXAlgoOrder through this view
    /// throws ArrayTypeMismatchException.
    /// </summary>
    public IWooXOrder[] ChildOrders
    {
      get => childOrders;
    }

    [JsonProperty("extremePrice")]
    public double? ExtremePrice
    {
      get => extremePrice;
      set => extremePrice = value;
    }

    [JsonProperty("callbackValue")]
    public double? CallbackValue
    {
      get => callbackValue;
      set => callbackValue = value;
    }

    [JsonProperty("rootAlgoOrderId")]
    public string RootAlgoOrderId
    {
      get => rootAlgoOrderId;
      set => rootAlgoOrderId = value;
    }

    [JsonProperty("tradeId")]
    public string TradeId
    {
      get => tradeId;
      set => tradeId = value;
    }

    [JsonProperty("executedPrice")]
    public double? ExecutedPrice
    {
      get => executedPrice;
      set => executedPrice = value;
    }

    [JsonProperty("executedQuantity")]
    public double? ExecutedQuantity
    {
      get => executedQuantity;
      set => executedQuantity = value;
    }

    [JsonProperty("fee")]
    public double? Fee
    {
      get => fee;
      set => fee = value;
    }
  }
}
