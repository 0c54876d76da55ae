/*
 * Callback delivering one order book level together with the instrument it belongs to.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void OrderBookLevelHandler(ICryptoComInstrument sender, CryptoComOrderBookLevel level);
}
