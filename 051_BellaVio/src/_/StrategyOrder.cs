/*
 * Holds the last known state of one order, either a whole strategy or one of its sub-orders.
 * ApplyUpdate merges an incoming event into the fields and returns whether anything that counts as
 * a change moved, and strategies use that result to decide what to report. IsActive classifies the
 * order as still working from its account, symbol and status.
 */
using BellaVio.API.Contracts;
namespace 낭;

using 낒;
using a;
using BellaVio.API;
using System;

internal class StrategyOrder {
    private string account;
    private double? triggerPrice;
    private ValratecOrderDuration? orderDuration;
    private ValratecOrderSide? orderSide;
    private ValratecOrderType? orderType;
    private double? price;
    private double? quantity;
    private string symbol;
    private ValratecOrderStatus? orderStatus;
    private string orderId;
    private double? fillAveragePrice;
    private double? fillQuantity;
    private string recordId;
    private string requestId;
    private DateTime time;
    private 낭넄 kind;
    private 낭넄 strategyKind;
    private long? strategyId;
    private bool isOco;
    private bool isSubOrder;
    private int? subOrderIndex;
    private double? trailAmount;
    private double? trailingDeltaPrice;
    public string Account {
        get => account;
        set => account = value;
    }

    public double? TriggerPrice {
        get => triggerPrice;
        set => triggerPrice = value;
    }

    public ValratecOrderDuration? OrderDuration {
        get => orderDuration;
        set => orderDuration = value;
    }

    public ValratecOrderSide? OrderSide {
        get => orderSide;
        set => orderSide = value;
    }

    public ValratecOrderType? OrderType {
        get => orderType;
        set => orderType = value;
    }

    public double? Price {
        get => price;
        set => price = value;
    }

    public double? Quantity {
        get => quantity;
        set => quantity = value;
    }

    public string Symbol {
        get => symbol;
        set => symbol = value;
    }

    public ValratecOrderStatus? OrderStatus {
        get => orderStatus;
        set => orderStatus = value;
    }

    public string OrderId {
        get => orderId;
        set => orderId = value;
    }

    public double? FillAveragePrice {
        get => fillAveragePrice;
        set => fillAveragePrice = value;
    }

    /// <summary>
    /// Written only by ApplyUpdate from fill events; other code can only read it.
    /// </summary>
    public double? FillQuantity {
        get => fillQuantity;
        private set => fillQuantity = value;
    }

    public string RecordId {
        get => recordId;
        set => recordId = value;
    }

    public string RequestId {
        get => requestId;
        set => requestId = value;
    }

    public DateTime Time {
        get => time;
        set => time = value;
    }

    /// <summary>
    /// A null OrderStatus counts as active as long as Account and Symbol are set, so an order is
    /// active before any status arrives; Replaced and Submitted also count as active.
    /// </summary>
    public bool IsActive
    {
        get {
            return Account != null &&
                   Symbol != null &&
                   OrderStatus != ValratecOrderStatus.Invalid &&
                   OrderStatus != ValratecOrderStatus.Filled &&
                   OrderStatus != ValratecOrderStatus.Stopped &&
                   OrderStatus != ValratecOrderStatus.Canceled &&
                   OrderStatus != ValratecOrderStatus.DoneForDay &&
                   OrderStatus != ValratecOrderStatus.Expired &&
                   OrderStatus != ValratecOrderStatus.Rejected &&
                   OrderStatus != ValratecOrderStatus.OrderNotFound;
        }
    }

    /// <summary>
    /// Set from the strategy's parameters in PopulateOrder, and IsTrailing depends on it.
    /// </summary>
    public 낭넄 Kind {
        get => kind;
        internal set => kind = value;
    }

    public 낭넄 StrategyKind {
        get => strategyKind;
        set => strategyKind = value;
    }

    /// <summary>
    /// Filled from the strategy definition in PopulateOrder, and only while it is still null.
    /// </summary>
    public long? StrategyId {
        get => strategyId;
        internal set => strategyId = value;
    }

    public bool IsOCO {
        get => isOco;
        internal set => isOco = value;
    }

    public bool IsSubOrder {
        get => isSubOrder;
        set => isSubOrder = value;
    }

    /// <summary>
    /// 1-based position among a strategy's sub-orders, assigned by OcoStrategy.Populate.
    /// </summary>
    public int? SubOrderIndex {
        get => subOrderIndex;
        set => subOrderIndex = value;
    }

    public bool IsTrailing
        => Kind == 낭넄.날냉;

    public double? TrailAmount {
        get => trailAmount;
        set => trailAmount = value;
    }

    public double? TrailingDeltaPrice {
        get => trailingDeltaPrice;
        set => trailingDeltaPrice = value;
    }

    /// <summary>
    /// Returns true when at least one tracked field took a different value; fields are overwritten
    /// even when unchanged.
    /// </summary>
    public bool
        ApplyUpdate(StrategyEvent naut)
    {
        var updated = false;

        switch (naut) {
            case SubmitInfoEvent u: {
                // A SubmitInfoEvent without SubmitInfo leaves the order untouched and returns
                // false.
                if (u.SubmitInfo != null) {
                    // Each of the eleven fields is compared before it is overwritten, so a new
                    // Quantity of 5 replacing 3 reports a change while an identical resubmission
                    // does not; null values from SubmitInfo are copied over too.
                    updated |= Account != u.SubmitInfo.Account;
                    Account = u.SubmitInfo.Account;

                    updated |= Symbol != u.SubmitInfo.Symbol;
                    Symbol = u.SubmitInfo.Symbol;

                    updated |= OrderSide != u.SubmitInfo.OrderSide;
                    OrderSide = u.SubmitInfo.OrderSide;

                    updated |= OrderDuration != u.SubmitInfo.OrderDuration;
                    OrderDuration = u.SubmitInfo.OrderDuration;

                    updated |= Price != u.SubmitInfo.Price;
                    Price = u.SubmitInfo.Price;

                    updated |= Quantity != u.SubmitInfo.Quantity;
                    Quantity = u.SubmitInfo.Quantity;

                    updated |= TriggerPrice != u.SubmitInfo.TriggerPrice;
                    TriggerPrice = u.SubmitInfo.TriggerPrice;

                    updated |= OrderType != u.SubmitInfo.OrderType;
                    OrderType = u.SubmitInfo.OrderType;

                    updated |= RecordId != u.SubmitInfo.RecordId;
                    RecordId = u.SubmitInfo.RecordId;

                    updated |= RequestId != u.SubmitInfo.RequestId;
                    RequestId = u.SubmitInfo.RequestId;

                    updated |= Time != u.SubmitInfo.Time;
                    Time = u.SubmitInfo.Time;
                }

                break;
            }

            case OrderStatusEvent u: {
                // The new status is always stored, but moving into Replaced or Submitted does not
                // count as a change: going from Submitted to Replaced stores Replaced yet returns
                // false.
                updated |= OrderStatus != u.OrderStatus &&
                    u.OrderStatus != ValratecOrderStatus.Replaced &&
                    u.OrderStatus != ValratecOrderStatus.Submitted;
                OrderStatus = u.OrderStatus;

                break;
            }

            default: {
                // Events of any other type are told apart by PropertyId, and ids not listed here
                // change nothing.
                switch (naut.PropertyId) {
                    // The order id is stored without marking a change, so an event that carries
                    // only the id returns false.
                    case var _ when naut.PropertyId == v.냹():
                        OrderId = naut.Value.ToString();
                        break;

                    case var _ when naut.PropertyId == v.넉():
                        // A value that does not parse leaves the previous fill price in place, and
                        // a first fill price replacing null counts as a change.
                        if (naut.Value.ToString().ToNullableDouble() is { } fillPrice) {
                            updated |= FillAveragePrice != fillPrice;
                            FillAveragePrice = fillPrice;
                        }

                        break;

                    case var _ when naut.PropertyId == v.낥():
                        // Fill quantity follows the same rule: 2 replacing 1 reports a change, and
                        // an unparseable value is ignored.
                        if (naut.Value.ToString().ToNullableDouble() is { } fill) {
                            updated |= FillQuantity != fill;
                            FillQuantity = fill;
                        }

                        break;

                    case var _ when naut.PropertyId == v.낼():
                        // This property's value is stored in TrailAmount.
                        if (naut.Value.ToString().ToNullableDouble() is { } trailingPrice) {
                            updated |= TrailAmount != trailingPrice;
                            TrailAmount = trailingPrice;
                        }

                        break;
                }

                break;
            }
        }

        return updated;
    }
}
