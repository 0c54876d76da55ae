/*
 * Read-only view of one execution: side, price, quantity, fee, UTC creation time, and the OrderId
 * of the order it belongs to.
 */
using CryptoComVendor.API.Enums;
using System;

namespace CryptoComVendor.API.Interfaces
{
    internal interface ICryptoComTrade
    {
        CryptoComSide Side { get; }
        string SymbolId { get; }
        double Fee { get; }
        string Id { get; }
        double Price { get; }
        double Quantity { get; }
        string OrderId { get; }
        DateTime CreationTimeUTC { get; }
    }
}
