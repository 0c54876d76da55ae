/*
 * Declares the callback that delivers a candle together with the instrument it belongs to.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void CandleHandler(ICryptoComInstrument sender, CryptoComCandle e);
}
