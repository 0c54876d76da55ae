/*
 * Read-only view of one order: its side, prices, quantities, UTC creation and update times, and
 * fill progress. Status, Type and TimeInForce are nullable, so callers must be ready for an order
 * where any of them is unset.
 */
using CryptoComVendor.API.Enums;
using System;

namespace CryptoComVendor.API.Interfaces
{
    internal interface ICryptoComOrder
    {
        CryptoComOrderStatus? Status { get; }
        CryptoComSide Side { get; }
        double TriggerPrice { get; }
        double Price { get; }
        double Quantity { get; }
        string Id { get; }
        CryptoComOrderType? Type { get; }
        DateTime CreationTimeUTC { get; }
        DateTime UpdateTimeUTC { get; }
        string SymbolId { get; }
        double CumulativeQuantity { get; }
        double AveragePrice { get; }
        CryptoComTimeInForce? TimeInForce { get; }
        bool IsPostOnly { get; }
        bool IsPartialFilled { get; }
    }
}
