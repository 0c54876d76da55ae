/*
 * Lets an implementer report whether margin trading is available.
 */
namespace CryptoComVendor.API
{
    internal interface IMarginTradingSupport
    {
        bool SupportMarginTrading { get; }
    }
}
