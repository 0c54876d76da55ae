/*
 * Minimal instrument contract: an identifier and a leverage value.
 */
namespace CryptoComVendor.API.Interfaces
{
    internal interface ICryptoComInstrument
    {
        string Id { get; }
        double Leverage { get; }
    }
}
