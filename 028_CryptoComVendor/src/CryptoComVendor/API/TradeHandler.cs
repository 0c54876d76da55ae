/*
 * Callback delivering a CryptoComTradeMessage together with the instrument it came from.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void TradeHandler(ICryptoComInstrument sender, CryptoComTradeMessage e);
}
