/*
 * Callback reporting an instrument's connection state along with a flag saying whether it is
 * reconnecting.
 */
using CryptoComVendor.API.Interfaces;

namespace CryptoComVendor.API
{
    internal delegate void ConnectionStateChangedHandler(ICryptoComInstrument sender, CryptoComConnectionState state, bool reconnecting);
}
