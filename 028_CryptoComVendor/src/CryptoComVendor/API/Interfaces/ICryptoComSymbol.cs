/*
 * Instrument that also reports whether it is an index.
 */
namespace CryptoComVendor.API.Interfaces
{
    internal interface ICryptoComSymbol : ICryptoComInstrument
    {
        bool IsIndex { get; }
    }
}
