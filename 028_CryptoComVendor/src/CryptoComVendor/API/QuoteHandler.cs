/*
 * Callback delivering a quote together with the instrument it came from.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void QuoteHandler(ICryptoComInstrument sender, CryptoComQuote e);
}
