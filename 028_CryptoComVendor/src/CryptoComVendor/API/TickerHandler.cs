using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    /// <summary>
    /// Called per ticker update; sender names the instrument.
    /// </summary>
    internal delegate void TickerHandler(ICryptoComInstrument sender, CryptoComTicker e);
}
