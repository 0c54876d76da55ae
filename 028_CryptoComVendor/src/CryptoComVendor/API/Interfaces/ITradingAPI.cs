/*
 * Resolves an instrument by id and supplies a price source for a given instrument.
 */
namespace CryptoComVendor.API.Interfaces
{
    internal interface ITradingAPI
    {
        IPriceSource GetPriceSource(ICryptoComInstrument instrument);

        ICryptoComInstrument GetInstrument(string id);
    }
}
