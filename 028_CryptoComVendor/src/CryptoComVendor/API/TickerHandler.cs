/*
 * Callback delivering a CryptoComTicker together with the instrument it came from.
 */
using CryptoComVendor.API.Interfaces;
using CryptoComVendor.API.Common;

namespace CryptoComVendor.API
{
    internal delegate void TickerHandler(ICryptoComInstrument sender, CryptoComTicker e);
}
