/*
 * Looks up a price by symbol using the Try pattern and exposes a PricesUpdated notification event.
 */
using System;

namespace CryptoComVendor.API.Interfaces
{
    internal interface IPriceSource
    {
        bool TryGetPrice(string symbol, out double price);
        event Action PricesUpdated;
    }
}
