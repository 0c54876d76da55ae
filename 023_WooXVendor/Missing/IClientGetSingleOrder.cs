namespace Unbroken.WooXVendor
{
    using System;

    /// <summary>
    /// A reply that names one order: the order placed (ClientPlaceOrderData) or the first row of a single-order
    /// reply (ClientGetOrderData).
    /// </summary>
    internal interface IClientGetSingleOrder
    {
        String OrderId { get; }
    }
}
