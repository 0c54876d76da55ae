/*
 * Callback carrying the sender instrument and two CryptoComInstrumentStatus values, o followed by
 * n.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void InstrumentStatusChangedHandler(ICryptoComInstrument sender, CryptoComInstrumentStatus o, CryptoComInstrumentStatus n);
}
