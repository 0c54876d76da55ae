/*
 * Represents a place-order request that can be saved, with a short unique id and the id of the
 * group it belongs to, and persists it through Settings. Quantity, price and trigger price are
 * stepped by the symbol's lot step or tick size and clamped to the symbol's limits. Equality and
 * hash code depend only on UniqueId, so a saved order keeps its identity while its parameters are
 * edited.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace OrderEntryPanel.Models.SavedOrders;

internal class SavedOrder : PlaceOrderRequestParameters, IUniqueID, ICustomizable
{
    public string UniqueId { get; private set; }

    public string SavedGroupId { get; set; }

    public IList<SettingItem> Settings
    {
        get
        {
            return
            [
                new SettingItemString("id", UniqueId),
                new SettingItemString("groupId", SavedGroupId),
                new SettingItemOrderRequestParameters("requestParameters", this)
            ];
        }
        set
        {
            // GetValue is used without defaults here, so the stored id and group replace the
            // current ones.
            UniqueId = value.GetValue<string>("id");
            SavedGroupId = value.GetValue<string>("groupId");

            var requestParameters = value.GetValue<PlaceOrderRequestParameters>("requestParameters");
            // Request parameters are merged through UpdateFrom only when the key yields a value.
            if (requestParameters != null)
            {
                UpdateFrom(requestParameters);
            }
        }
    }

    public SavedOrder()
    {
    }

    public SavedOrder(OrderRequestParameters requestParameters)
    {
        UniqueId = Guid.NewGuid().ToShortString();
        // New saved orders start in the default group.
        SavedGroupId = SavedOrderTableItem.DEFAULT_GROUP;
        UpdateFrom(requestParameters);
    }

    public void IncreaseQuantity()
    {
        // Step sizes come from the symbol, so without one the call does nothing.
        if (Symbol == null)
        {
            return;
        }

        this.Quantity += Symbol.LotStep;
        // Example: with LotStep 1, MaxLot 10 and Quantity 10, the quantity goes to 11 and is then
        // clamped back to 10.
        this.Quantity = Math.Min(this.Quantity, Symbol.MaxLot);
    }

    public void DecreaseQuantity()
    {
        if (Symbol == null)
        {
            return;
        }

        this.Quantity -= Symbol.LotStep;
        // Clamped from below to MinLot, so decreasing from the minimum leaves the quantity at
        // MinLot.
        this.Quantity = Math.Max(this.Quantity, Symbol.MinLot);
    }

    public void IncreasePrice()
    {
        // A NaN price means none is set, so there is nothing to step.
        if (Symbol == null || double.IsNaN(Price))
        {
            return;
        }

        // Increases have no upper cap.
        this.Price += Symbol.TickSize;
    }

    public void DecreasePrice()
    {
        if (Symbol == null || double.IsNaN(Price))
        {
            return;
        }

        this.Price -= Symbol.TickSize;
        // The price floors at one tick: with TickSize 0.25 and Price 0.25, it drops to 0 and is
        // then raised back to 0.25.
        this.Price = Math.Max(this.Price, Symbol.TickSize);
    }

    public void IncreaseTriggerPrice()
    {
        if (Symbol == null || double.IsNaN(TriggerPrice))
        {
            return;
        }

        this.TriggerPrice += Symbol.TickSize;
    }

    public void DecreaseTriggerPrice()
    {
        if (Symbol == null || double.IsNaN(TriggerPrice))
        {
            return;
        }

        this.TriggerPrice -= Symbol.TickSize;
        // The same one-tick floor as DecreasePrice applies to the trigger price.
        this.TriggerPrice = Math.Max(this.TriggerPrice, Symbol.TickSize);
    }

    public bool Equals(SavedOrder? other)
    {
        if (other == null)
        {
            return false;
        }

        if (ReferenceEquals(this, other))
        {
            return true;
        }

        // Two orders with the same id are equal even if their prices or quantities differ.
        return UniqueId == other.UniqueId;
    }

    public override bool Equals(object? obj)
    {
        if (obj == null)
        {
            return false;
        }

        if (ReferenceEquals(this, obj))
        {
            return true;
        }

        // An exact runtime type match is required, so a derived type never equals a SavedOrder.
        if (obj.GetType() != GetType())
        {
            return false;
        }

        return Equals((SavedOrder)obj);
    }

    public override int GetHashCode()
    {
        // UniqueId is set only by the parameterised constructor or the Settings setter, so a
        // default-constructed order needs one of these before hashing.
        return UniqueId.GetHashCode();
    }
}
